/*
 * Maintains imported supplier invoices per company. A batch import parses each invoice's project
 * string into three segments and upserts rows keyed on company, document number and those
 * segments, while a single-row upsert also keys on a guid. Deletions spare rows with int_nodelete
 * set to 1, and a query reads two local-currency settings from meta_setting. Each public method
 * opens and disposes its own SQL Server context, so nothing tracked carries over between calls.
 * The batch path commits every 100 rows and once at the end, so a failure partway leaves the
 * earlier batches saved.
 */
using Microsoft.Extensions.Logging.Abstractions;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ImportedSupplierInvoice;
using ZalsaLio.Core.Types.__SupplierInvoice;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedSupplierInvoice
{
    public class ImportedSupplierInvoiceRepository : IImportedSupplierInvoiceRepository
    {
        private readonly ISystemOptions _systemOptions;
        private readonly IProjectSegmentsParser _projectSegmentsParser;
        private readonly ILogger _logger;
        public ImportedSupplierInvoiceRepository(
            ISystemOptions systemOptions, 
            IProjectSegmentsParser projectSegmentsParser,
            ILogger<ImportedSupplierInvoiceRepository> logger)
        {
            _systemOptions = systemOptions;
            _projectSegmentsParser = projectSegmentsParser;
            _logger = logger;
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Rows with int_nodelete 1 stay; nothing else narrows the wipe, so every guid in
                // the company is affected.
                context.DeleteWhere<EntityFramework.imported_supplierinvoice>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }

        public void DeleteOtherRows(int? companyId, Guid guid, IEnumerable<(int? Project0, int? Project1, int? Project2, int? DocumentNo)> keepRows)
        {
            // Value tuples compare field by field, and two nulls in the same field count as equal,
            // so null segments in keepRows match null columns. The interface names the positions
            // Project0..DocumentNo, but callers (ZalsaLioExternalSyncVismaEEkonom) pass (documentNo, project0, project1, project2).
            var keep = new HashSet<(int? documentNumber, int? project0, int? project1, int? project2)>(keepRows
                .Select(x => (x.Item1, x.Item2, x.Item3, x.Item4)));
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Company, guid and protection are filtered in SQL, and the keep test runs in
                // memory after ToList, because a HashSet of tuples cannot be translated into a
                // query. A null int_nodelete is matched explicitly, so such rows are deletable
                // whatever null rules the query uses. Example: with a keep entry whose first item
                // is 5, second 1 and the rest null, a row with int_documentno 5, int_project0 1
                // and null segments stays, and the same document under int_project0 2 is removed.
                var rows = context.imported_supplierinvoice
                    .Where(x => x.int_company == companyId
                             && x.guid_id == guid
                             && (x.int_nodelete == null || x.int_nodelete != 1))
                    .ToList()
                    .Where(x => !keep.Contains((x.int_documentno, x.int_project0, x.int_project1, x.int_project2)))
                    .ToList();
                // The early return skips SaveChanges and the log line when every row is kept or
                // none match.
                if (rows.Count == 0)
                {
                    return;
                }
                context.imported_supplierinvoice.RemoveRange(rows);
                context.SaveChanges();
                _logger.LogInformation(
                    "Deleted {Count} imported_supplierinvoice rows of removed projects or old document numbers of invoice {Guid} in company {CompanyId}",
                    rows.Count,
                    guid,
                    companyId);
            }
        }

        public SupplierInvoiceLocalCurrencySettings GetLocalCurrencySettings()
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The select has no FROM, so it yields exactly one row and Single cannot fail on
                // count. Enabled is 1 only when the trimmed supplierinvoice_local_currency value
                // equals '1', and a missing setting counts as '0'. LocalCurrency is the trimmed
                // system_currency_code, or 'SEK' when it is missing or blank.
                const string query = @"select
    case when isnull((select top 1 ltrim(rtrim(convert(nvarchar(4000), str_value))) from meta_setting where str_property = 'supplierinvoice_local_currency'), '0') = '1' then 1 else 0 end as Enabled,
    isnull(nullif(ltrim(rtrim((select top 1 convert(nvarchar(50), str_value) from meta_setting where str_property = 'system_currency_code'))), ''), 'SEK') as LocalCurrency";
                var row = context.Database.SqlQuery<LocalCurrencySettingsRow>(query).Single();
                return new SupplierInvoiceLocalCurrencySettings(row.Enabled == 1, row.LocalCurrency);
            }
        }

        public void Import(IEnumerable<IImportedSupplierInvoiceAdapter> supplierInvoices)
        {
            // Materialized once, so the count, the company list and the loop all read the same
            // items without enumerating the source again.
            supplierInvoices = supplierInvoices.ToList();
            _logger.LogInformation($"Import {supplierInvoices.Count()} supplier invoices to imported_supplierinvoice");
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // With change detection off, edits to loaded entities would go unnoticed, so each
                // row's state is set explicitly below; this also spares the full change scan that
                // Local and Entry otherwise run on each access.
                context.Configuration.AutoDetectChangesEnabled = false;
                var insertedOrUpdated = 0;
                var companies = supplierInvoices.Select(x => (int?) x.CompanyId).Distinct().ToList();
                // existingSegments stays a query, not a list: each Any below sends its own round
                // trip, so rows saved by an earlier batch of 100 count as existing.
                var existingSegments = context.imported_supplierinvoice
                    .Where(x => companies.Contains(x.int_company))
                    .Select(x => new
                    {
                        x.int_company,
                        x.int_documentno,
                        x.int_project0,
                        x.int_project1,
                        x.int_project2
                    });
                foreach (var supplierInvoice in supplierInvoices)
                {
                    var projectSegments = _projectSegmentsParser.Parse(supplierInvoice.Project);
                    var exists = existingSegments.Any(x =>
                        x.int_company == supplierInvoice.CompanyId &&
                        x.int_documentno == supplierInvoice.DocumentNo &&
                        x.int_project0 == projectSegments.Project0 &&
                        x.int_project1 == projectSegments.Project1 &&
                        x.int_project2 == projectSegments.Project2
                    );
                    // The tracked Local set is searched first, in memory with C# equality, so an
                    // invoice repeated in the same input reuses the entity added earlier. The
                    // database is queried only when exists says a row is there. Example: two
                    // inputs with company 3, document 10 and segments (1, null, null) before any
                    // save give one Added entity, updated twice.
                    var recordToImport = context.imported_supplierinvoice.Local.FirstOrDefault(x =>
                        x.int_documentno == supplierInvoice.DocumentNo &&
                        x.int_company == supplierInvoice.CompanyId &&
                        x.int_project0 == projectSegments.Project0 &&
                        x.int_project1 == projectSegments.Project1 &&
                        x.int_project2 == projectSegments.Project2
                    ) ?? (exists ? context.imported_supplierinvoice.FirstOrDefault(x =>
                        x.int_documentno == supplierInvoice.DocumentNo &&
                        x.int_company == supplierInvoice.CompanyId &&
                        x.int_project0 == projectSegments.Project0 &&
                        x.int_project1 == projectSegments.Project1 &&
                        x.int_project2 == projectSegments.Project2
                    ) : null);
                    if (recordToImport == null)
                    {
                        // A new entity gets only company and document number here; segments are
                        // set below for new and existing rows alike, and guid_id and int_nodelete
                        // are left unset.
                        recordToImport = new EntityFramework.imported_supplierinvoice
                        {
                            int_documentno = supplierInvoice.DocumentNo,
                            int_company = supplierInvoice.CompanyId
                        };
                    }
                    recordToImport.dec_sum = supplierInvoice.Sum;
                    recordToImport.dec_invoice_total = supplierInvoice.InvoiceTotal;
                    recordToImport.int_project0 = projectSegments.Project0;
                    recordToImport.int_project1 = projectSegments.Project1;
                    recordToImport.int_project2 = projectSegments.Project2;
                    recordToImport.time_supplierinvoicedate = supplierInvoice.InvoiceDate.ToString("yyyy-MM-dd");
                    recordToImport.str_supplierinvoicetype = supplierInvoice.InvoiceType;
                    recordToImport.str_project = supplierInvoice.Project;
                    recordToImport.str_suppliername = supplierInvoice.SupplierName;
                    recordToImport.str_supplierinvoiceno = supplierInvoice.SupplierInvoiceNo;
                    // State follows the database check rather than id. A repeat added before the
                    // last save stays Added and is inserted once, while one saved by an earlier
                    // batch is found by exists and becomes Modified.
                    context.Entry(recordToImport).State = exists
                        ? System.Data.Entity.EntityState.Modified
                        : System.Data.Entity.EntityState.Added;
                    insertedOrUpdated++;
                    if (insertedOrUpdated % 100 == 0)
                    {
                        _logger.LogInformation($"{insertedOrUpdated} supplier invoices have been stashed, save changes");
                        context.SaveChanges();
                    }
                }
                _logger.LogInformation($"{insertedOrUpdated} supplier invoices have been stashed, save changes");
                // The final save covers the remainder; with an empty input it writes nothing and
                // the log reports 0.
                context.SaveChanges();
            }
        }
        public void Import(IImportedSupplierInvoiceDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Unlike the batch path, this upsert also matches on guid_id, uses id to choose
                // between Added and Modified, and sets int_nodelete.
                var recordToImport = context.imported_supplierinvoice.FirstOrDefault(x =>
                    x.int_project0 == dto.Project0
                    && x.int_project1 == dto.Project1
                    && x.int_project2 == dto.Project2
                    && x.int_company == dto.CompanyId
                    && x.int_documentno == dto.DocumentNo
                    && x.guid_id == dto.Guid
                );

                if (recordToImport == null)
                {
                    recordToImport = new EntityFramework.imported_supplierinvoice();
                    recordToImport.int_company = dto.CompanyId;
                    recordToImport.int_documentno = dto.DocumentNo;
                    recordToImport.int_project0 = dto.Project0;
                    recordToImport.int_project1 = dto.Project1;
                    recordToImport.int_project2 = dto.Project2;
                    recordToImport.guid_id = dto.Guid;
                }
                recordToImport.int_nodelete = dto.NoDelete;
                recordToImport.str_supplierinvoiceno = dto.SupplierInvoiceNo;
                recordToImport.str_project = dto.Project;
                recordToImport.dec_invoice_total = dto.InvoiceTotal;
                recordToImport.dec_sum = dto.Sum;
                recordToImport.dec_total = dto.Total;
                recordToImport.time_paid = dto.Paid;
                // Stored as a yyyy-MM-dd string, like the batch import. A null InvoiceDate is
                // stored as null.
                recordToImport.time_supplierinvoicedate = dto.InvoiceDate?.ToString("yyyy-MM-dd");
                recordToImport.str_supplierinvoicetype = dto.SupplierInvoiceType;
                // The supplier name is cut to its first 50 characters, so a 60-character name
                // keeps characters 0 to 49; null or empty is stored as given.
                recordToImport.str_suppliername = String.IsNullOrEmpty(dto.SupplierName) ? dto.SupplierName : dto.SupplierName.Substring(0, Math.Min(dto.SupplierName.Length, 50));
                context.Entry(recordToImport).State = recordToImport.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                context.SaveChanges();
            }
        }

        /// <summary>
        /// Target for SqlQuery, which maps the Enabled and LocalCurrency columns of the settings
        /// query to these properties by name.
        /// </summary>
        private sealed class LocalCurrencySettingsRow
        {
            public int Enabled { get; set; }
            public string LocalCurrency { get; set; }
        }
    }
}
