/*
 * Stores and updates supplier invoices, opening a fresh Entities context from the configured
 * connection string for each public call, so nothing stays tracked between calls. Add builds an
 * invoice from a matching workorder or project, or from the company alone. It saves the invoice
 * first, then parses article lines from the Peppol XML, then stores a blob row holding the PDF and
 * XML bytes. The update methods load a row by key and do nothing when it is missing.
 * CreateExistingSupplierInvoiceArticleLines backfills article lines for invoices that have none in
 * two passes, Peppol XML and then stored parsed data, paging 100 invoices at a time and logging a
 * summary report.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data.Entity;
using System.Diagnostics;
using System.Linq;
using System.Text;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;
using ZalsaLio.Core.Types;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.SupplierInvoice
{
    using SupplierInvoice = ZalsaLio.EntityFramework.SupplierInvoice;

    public class SupplierInvoiceRepository : ISupplierInvoiceRepository
    {
        private readonly ISystemOptions _systemOptions;
        private readonly ILogger<SupplierInvoiceRepository> _logger;
        /// <summary>
        /// Number of invoices fetched per page in the backfill passes; a page shorter than this is
        /// taken as the last one.
        /// </summary>
        private const int SUPPLIER_INVOICE_BATCH_SIZE = 100;

        public SupplierInvoiceRepository(ISystemOptions systemOptions, ILogger<SupplierInvoiceRepository> logger) =>
            (_systemOptions, _logger) = (systemOptions, logger);

        /// <summary>
        /// Loads by primary key, and an unknown id is a silent no-op; the status enum is stored as
        /// its integer value. Setting the entry to Modified makes EF6 write every column of the
        /// row, not just the status.
        /// </summary>
        public void UpdateStatus(IUpdateStatusDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var invoice = db.SupplierInvoices.Find(dto.SupplierInvoiceId);
                if (invoice == null) return;

                invoice.int_status = (int)dto.Status;
                db.Entry(invoice).State = EntityState.Modified;
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Same load, no-op-if-missing and Modified-save pattern as UpdateStatus, applied to the
        /// document number.
        /// </summary>
        public void UpdateDocumentNumber(IUpdateDocumentNumberDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var invoice = db.SupplierInvoices.Find(dto.SupplierInvoiceId);
                if (invoice == null) return;

                invoice.int_documentno = dto.DocumentNumber;
                db.Entry(invoice).State = EntityState.Modified;
                db.SaveChanges();
            }
        }

        public void Add(ISupplierInvoiceDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Because ?? binds tighter than ?:, each branch falls back to
                // SupplierInvoice.Create(dto.Company) when no workorder or project matches. A
                // workorder id that exists only under another company gives a company-only invoice
                // rather than an error.
                var supplierInvoice = dto.Workorder.HasValue
                    ? db.Workorder.FirstOrDefault(x =>
                          x.Id == dto.Workorder &&
                          x.CompanyId == dto.Company)?.CreateSupplierInvoice() ??
                      SupplierInvoice.Create(dto.Company)
                    : db.project.FirstOrDefault(x =>
                          x.int_project0 == dto.Project0 &&
                          x.int_project1 == dto.Project1 &&
                          x.int_project2 == dto.Project2 &&
                          x.int_company == dto.Company)?.CreateSupplierInvoice() ??
                      SupplierInvoice.Create(dto.Company);

                // The XML sequence is materialized once because it is used twice, by the
                // article-line parser and by the blob.
                var xmlDocument = dto.XmlDocument.ToArray();

                // When no invoice object was produced, the else branch throws
                // ReferenceSegmentParserException and nothing is saved.
                if (supplierInvoice != null)
                {
                    // Status is applied only when supplied; otherwise the value set by the factory
                    // stays.
                    if (dto.Status.HasValue)
                    {
                        supplierInvoice.SetStatus(dto.Status.GetValueOrDefault());
                    }

                    supplierInvoice.int_documentno = dto.DocumentNo;
                    supplierInvoice.dec_vat_amount = dto.VatAmount;
                    supplierInvoice.str_supplier_name = dto.SupplierName;
                    supplierInvoice.str_customer_number = dto.AutoCustomerNumber;
                    supplierInvoice.int_auto_constructionvat = dto.AutoConstructionVat;
                    supplierInvoice.str_invoice_number = dto.InvoiceNumber;
                    supplierInvoice.str_supplier_number = dto.SupplierNumber;
                    supplierInvoice.str_organisation_number = dto.OrganisationNumber;
                    supplierInvoice.int_constructionvat = dto.ConstructionVat;
                    supplierInvoice.str_currency_code = dto.CurrencyCode;
                    supplierInvoice.str_credit_number = dto.CreditNumber;
                    supplierInvoice.str_invoice_date = dto.InvoiceDate;
                    supplierInvoice.str_due_date = dto.DueDate;
                    supplierInvoice.str_auto_bgiro = dto.AutoBgiro;
                    supplierInvoice.str_auto_pgiro = dto.AutoPgiro;
                    supplierInvoice.str_auto_orgnr = dto.AutoOrgnr;
                    supplierInvoice.str_delivery_date = dto.DeliveryDate;
                    supplierInvoice.dec_total = dto.Total;
                    supplierInvoice.str_ocrdata = dto.OcrData;
                    supplierInvoice.str_type_of_invoice = dto.InvoiceType;
                    // File size is the byte count of the PDF sequence, which is enumerated again
                    // for the blob below.
                    supplierInvoice.int_filesize = dto.PdfDocument.Count();
                    supplierInvoice.int_einvoice = dto.EInvoice;
                    supplierInvoice.time_status0 = dto.Status0;
                    supplierInvoice.time_status1 = dto.Status1;
                    supplierInvoice.str_proposed_attesters = dto.ProposedAttesters;

                    // The invoice is saved before anything else so its row exists and
                    // supplierInvoice.id can be used by the article lines and the blob.
                    db.SupplierInvoices.Add(supplierInvoice);
                    db.Entry(supplierInvoice).State = EntityState.Added;
                    db.SaveChanges();

                    // Parse failures are caught and logged inside CreateXmlArticleLines, so an
                    // invoice with unreadable XML is still stored together with its blob.
                    CreateXmlArticleLines(db, supplierInvoice, xmlDocument);

                    // The blob keeps the original PDF and the same XML bytes that were parsed;
                    // GetBlob and GetAttachment return only the PDF part.
                    var blob = new SupplierInvoiceBlob
                    {
                        Invoice = dto.PdfDocument.ToArray(),
                        Xml = xmlDocument,
                        SupplierInvoiceId = supplierInvoice.id
                    };

                    db.SupplierInvoiceBlob.Add(blob);
                    db.Entry(blob).State = EntityState.Added;
                    db.SaveChanges();
                }
                else
                {
                    throw new ReferenceSegmentParserException();
                }
            }
        }

        /// <summary>
        /// Parses Peppol article lines for an invoice that is already saved and saves them in their
        /// own SaveChanges. On any exception it detaches the pending lines and logs the error
        /// instead of rethrowing. The detach matters because the caller goes on to save the blob on
        /// the same context, and that save would otherwise try to insert the failed lines again.
        /// </summary>
        private void CreateXmlArticleLines(Entities db, SupplierInvoice supplierInvoice, byte[] xml)
        {
            try
            {
                var lines = PeppolInvoiceXmlArticleLineParser.ParseXml(supplierInvoice, xml);
                db.SupplierInvoiceArticleLines.AddRange(lines);
                db.SaveChanges();
            }
            catch (Exception error)
            {
                DetachAddedArticleLines(db);

                var errorString = error.ToMelroroJsonSafe(true);

                _logger.LogError(error,
                    "SupplierInvoiceRepository: SupplierInvoice ID={supplierInvoiceId}: Error parsing XML\n{error}",
                    supplierInvoice.id, errorString);
            }
        }

        /// <summary>
        /// Only article-line entries in the Added state are detached; the invoice and other tracked
        /// entities keep their state. ToList takes a snapshot first, because changing entry states
        /// while enumerating the change tracker would alter the sequence being walked.
        /// </summary>
        private static void DetachAddedArticleLines(Entities db)
        {
            foreach (var entry in db.ChangeTracker.Entries<SupplierInvoice_ArticleLine>()
                         .Where(e => e.State == EntityState.Added)
                         .ToList())
            {
                entry.State = EntityState.Detached;
            }
        }

        /// <summary>
        /// Same load, no-op-if-missing and Modified-save pattern, storing the export error message
        /// on the invoice.
        /// </summary>
        public void SetExportError(int id, string message)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var invoice = db.SupplierInvoices.Find(id);
                if (invoice == null) return;

                invoice.str_exporterror = message;
                db.Entry(invoice).State = EntityState.Modified;
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Delegates the calculation to the stored procedure dbo.setSupplierinvoiceLocalSum,
        /// sending the rate as a decimal parameter with precision 19 and scale 10. No existence
        /// check on the invoice is made here.
        /// </summary>
        public void SetLocalSum(int supplierInvoiceId, decimal rate)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                db.Database.ExecuteSqlCommand("exec dbo.setSupplierinvoiceLocalSum @int_supplierinvoice, @dec_rate",
                    new SqlParameter("@int_supplierinvoice", System.Data.SqlDbType.Int) { Value = supplierInvoiceId },
                    new SqlParameter("@dec_rate", System.Data.SqlDbType.Decimal) { Precision = 19, Scale = 10, Value = rate });
            }
        }

        /// <summary>
        /// Returns the PDF bytes of the first blob row for the invoice, or null when there is none;
        /// no ordering is applied if several rows match.
        /// </summary>
        public byte[] GetBlob(int supplierInvoiceId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.SupplierInvoiceBlob
                    .FirstOrDefault(x => x.SupplierInvoiceId == supplierInvoiceId)
                    ?.Invoice;
            }
        }

        /// <summary>
        /// The result is built while the context is still open; Find yields null for an unknown id,
        /// and that null is passed to SupplierInvoiceDtoResult as is.
        /// </summary>
        public ISupplierInvoiceDtoResult Get(int supplierInvoiceId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return new SupplierInvoiceDtoResult(db.SupplierInvoices.Find(supplierInvoiceId));
            }
        }

        /// <summary>
        /// Unlike GetBlob, the invoice row is expected to exist: when Find returns null, reading
        /// its fields throws NullReferenceException. A missing blob only leaves Blob null.
        /// </summary>
        public ISupplierInvoiceAttachmentDtoResult GetAttachment(int supplierInvoiceId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var model = db.SupplierInvoices.Find(supplierInvoiceId);
                var blob = db.SupplierInvoiceBlob.FirstOrDefault(x => x.SupplierInvoiceId == supplierInvoiceId)?.Invoice;

                return new SupplierInvoiceAttachmentDtoResult
                {
                    InvoiceNumber = model.str_invoice_number,
                    SupplierName = model.str_supplier_name,
                    FileName = model.str_filename,
                    Blob = blob
                };
            }
        }

        /// <summary>
        /// Both passes share one context. The Peppol pass runs first, so an invoice eligible for
        /// both gets its lines from XML, and the DocParser pass then skips it because its filter
        /// excludes invoices that already have article lines. The logged total is the sum of the
        /// two pass counts.
        /// </summary>
        public void CreateExistingSupplierInvoiceArticleLines()
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var timer = Stopwatch.StartNew();
                var sb = new StringBuilder();

                _logger.LogInformation("SupplierInvoiceRepository: Creating article lines ...");

                sb.AppendLine("    Peppol XML Invoices");
                var countPeppolArticleLines = CreateExistingSupplierInvoiceArticleLinesFromPeppolXml(db, sb);

                sb.AppendLine("    DocParser Invoices");
                var countDocParserArticleLines = CreateExistingSupplierInvoiceArticleLinesFromDocParser(db, sb);

                timer.Stop();

                sb.AppendLine($"    Total Lines Created:  {countPeppolArticleLines + countDocParserArticleLines}");
                sb.AppendLine($"    Total Duration:       {timer.Elapsed}");

                _logger.LogInformation(
                    "SupplierInvoiceRepository: Creating article lines ... Complete\n{message}",
                    sb.ToString());
            }
        }

        /// <summary>
        /// Backfills lines from stored Peppol XML for invoices that have a blob with XML and no
        /// article lines yet, and returns the number of lines created.
        /// </summary>
        private int CreateExistingSupplierInvoiceArticleLinesFromPeppolXml(Entities db, StringBuilder sb)
        {
            var timer = Stopwatch.StartNew();
            var lineCount = 0;
            var lastId = 0;

            // This count is taken once for the report only; the loop below runs its own queries
            // and does not rely on it.
            var count = (from invoice in db.SupplierInvoices
                    join blob in db.SupplierInvoiceBlob on invoice.id equals blob.SupplierInvoiceId
                    where blob.Xml != null &&
                          !db.SupplierInvoiceArticleLines.Any(l => l.SupplierInvoiceId == invoice.id)
                    select new { Invoice = invoice, blob.Xml })
                .Count();

            sb.AppendLine($"        Invoice Count: {count}");

            while (true)
            {
                // Keyset paging: the id > lastId filter is needed because an invoice whose parsing
                // fails or yields no lines still has no lines, and without the filter it would be
                // fetched again on every loop forever. For example, after a page whose highest id
                // is 400, the next query starts at the first qualifying id above 400.
                var batch = (from invoice in db.SupplierInvoices
                        join blob in db.SupplierInvoiceBlob on invoice.id equals blob.SupplierInvoiceId
                        where blob.Xml != null &&
                              !db.SupplierInvoiceArticleLines.Any(l => l.SupplierInvoiceId == invoice.id) &&
                              invoice.id > lastId
                        orderby invoice.id
                        select new { Invoice = invoice, blob.Xml })
                    .Take(SUPPLIER_INVOICE_BATCH_SIZE)
                    .ToList();

                if (batch.Count == 0)
                {
                    break;
                }

                // Since the page is ordered by id, the maximum is its last id.
                lastId = batch.Max(i => i.Invoice.id);

                foreach (var invoiceData in batch)
                {
                    try
                    {
                        // Each invoice is saved on its own, so a failure loses only that invoice's
                        // lines and earlier invoices stay committed.
                        var lines = PeppolInvoiceXmlArticleLineParser.ParseXml(invoiceData.Invoice, invoiceData.Xml);

                        db.SupplierInvoiceArticleLines.AddRange(lines);
                        db.SaveChanges();

                        lineCount += lines.Count;
                    }
                    catch (Exception error)
                    {
                        // Without this detach, the failed lines would stay Added and be submitted
                        // again by the next invoice's SaveChanges.
                        DetachAddedArticleLines(db);

                        var errorString = error.ToMelroroJsonSafe(true);

                        sb.AppendLine($"    ERROR! SupplierInvoice ID={invoiceData.Invoice.id}: {errorString}");

                        _logger.LogError(error,
                            "SupplierInvoiceRepository: SupplierInvoice ID={supplierInvoiceId}: Error parsing Peppol XML\n{error}",
                            invoiceData.Invoice.id, errorString);
                    }
                }

                // A short page means no qualifying rows remain, which saves one final empty query.
                if (batch.Count < SUPPLIER_INVOICE_BATCH_SIZE)
                {
                    break;
                }
            }

            timer.Stop();

            sb.AppendLine($"        Lines Created:  {lineCount}");
            sb.AppendLine($"        Duration:       {timer.Elapsed}");

            return lineCount;
        }

        /// <summary>
        /// Backfills lines from previously stored parsed data, for invoices with non-null
        /// str_ai_parsed_data whose blob has int_ai_parsed equal to 3 and that have no article
        /// lines. Paging, per-invoice saving and the detach on failure work as in the Peppol pass.
        /// </summary>
        private int CreateExistingSupplierInvoiceArticleLinesFromDocParser(Entities db, StringBuilder sb)
        {
            var timer = Stopwatch.StartNew();
            var lineCount = 0;
            var lastId = 0;

            var count = (from invoice in db.SupplierInvoices
                    join blob in db.SupplierInvoiceBlob on invoice.id equals blob.SupplierInvoiceId
                    where invoice.str_ai_parsed_data != null &&
                          blob.int_ai_parsed == 3 &&
                          !db.SupplierInvoiceArticleLines.Any(l => l.SupplierInvoiceId == invoice.id)
                    select invoice)
                .Count();

            sb.AppendLine($"        Invoice Count: {count}");

            while (true)
            {
                var batch = (from invoice in db.SupplierInvoices
                        join blob in db.SupplierInvoiceBlob on invoice.id equals blob.SupplierInvoiceId
                        where invoice.str_ai_parsed_data != null &&
                              blob.int_ai_parsed == 3 &&
                              !db.SupplierInvoiceArticleLines.Any(l => l.SupplierInvoiceId == invoice.id) &&
                              invoice.id > lastId
                        orderby invoice.id
                        select invoice)
                    .Take(SUPPLIER_INVOICE_BATCH_SIZE)
                    .ToList();

                if (batch.Count == 0)
                {
                    break;
                }

                // Advances the keyset cursor past this page, so invoices whose parsing failed are
                // not retried by later pages.
                lastId = batch.Max(i => i.id);

                foreach (var supplierInvoice in batch)
                {
                    try
                    {
                        var data = supplierInvoice.str_ai_parsed_data;
                        // The lines come from JSpecInvoiceArticleLineParser reading the stored
                        // text, not from the blob bytes.
                        var lines = JSpecInvoiceArticleLineParser.ParseLines(supplierInvoice, data);

                        db.SupplierInvoiceArticleLines.AddRange(lines);
                        db.SaveChanges();

                        lineCount += lines.Count;
                    }
                    catch (Exception error)
                    {
                        DetachAddedArticleLines(db);

                        var errorString = error.ToMelroroJsonSafe(true);

                        sb.AppendLine($"    ERROR! SupplierInvoice ID={supplierInvoice.id}: {errorString}");

                        _logger.LogError(error,
                            "SupplierInvoiceRepository: SupplierInvoice ID={supplierInvoiceId}: Error parsing Peppol XML\n{error}",
                            supplierInvoice.id, errorString);
                    }
                }

                // Same short-page stop as in the Peppol pass.
                if (batch.Count < SUPPLIER_INVOICE_BATCH_SIZE)
                {
                    break;
                }
            }

            timer.Stop();

            sb.AppendLine($"        Lines Created:  {lineCount}");
            sb.AppendLine($"        Duration:       {timer.Elapsed}");

            return lineCount;
        }
    }
}
