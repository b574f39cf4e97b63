/*
 * Imports released customer invoices and credit notes from Visma.net, split per project. Run first
 * clears the company's imported invoices when a resync is requested, then lists documents modified
 * since FetchFrom. For each document with at least one line holding a non-blank value in the
 * configured project segment, lines are grouped by that value and each group becomes one record
 * with the summed line amount. The document's PDF is then fetched once through ImportFile.
 * Completed receives whether any record was imported.
 */
using System.Linq;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Services.ImportedInvoiceFile;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoices
{
    public class ImportCustomerInvoices : BaseExternalSync
    {
        private readonly ImportCustomerInvoicesConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly IImportedInvoiceService _service;
        private readonly IImportedInvoiceFileService _fileService;
        private readonly IProjectSegmentsParser _projectSegmentsParser;


        public ImportCustomerInvoices(ImportCustomerInvoicesConfig config, IVismaNetApiClient client,
            IImportedInvoiceService service, IImportedInvoiceFileService fileService, IProjectSegmentsParser projectSegmentsParser)
        {
            _config = config;
            _client = client;
            _service = service;
            _fileService = fileService;
            _projectSegmentsParser = projectSegmentsParser;
        }

        public override IExternalSyncResult Run()
        {
            // The delete runs before both imports, so the company's records after a resync come
            // only from the documents fetched in this run.
            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            // Both imports are called into variables first, so credit notes are imported even when
            // invoices already yielded records; an inline || would skip the second call.
            var invoicesProcessedDone = ImportInvoices();
            var creditNotesProcessedDone = ImportCreditNotes();
            
            return Completed(invoicesProcessedDone || creditNotesProcessedDone);
        }
        
        private bool ImportInvoices()
        {
            var processedAny = false;
            
            var endpoint = new Endpoint(_config.Url, "v1/customerinvoice")
            {
                LastModified = _config.FetchFrom,
                Released = true
            };

            var models = _client.List<CustomerInvoice>(endpoint).Result;

            foreach (var customerInvoice in models)
            {
                // Lines whose Segments is null count as having no project. A document with no line
                // carrying a non-blank project value is skipped entirely, including its PDF.
                if (customerInvoice.invoiceLines.Any(line => line.SubAccount.Segments?.Any(seg => seg.segmentId == _config.ProjectNumberSegmentId && !string.IsNullOrWhiteSpace(seg.segmentValue)) ?? false))
                {
                    // The key is the value of the first project segment on the line, or null when
                    // the line has none. Example: lines with values P1, P1 and P2 plus one line
                    // without the segment give group P1 (two lines, amounts summed), group P2 and
                    // a null group that is skipped, so two records are imported.
                    foreach (var invLinesGroup in customerInvoice.invoiceLines.GroupBy(invoiceLine => invoiceLine.SubAccount.Segments?.FirstOrDefault(x => x.segmentId == _config.ProjectNumberSegmentId)?.segmentValue))
                    {
                        if (invLinesGroup.Key == null) continue;
                        var invoiceLines = invLinesGroup.First();
                        var invoiceLinesSum = invLinesGroup.Sum(p => p.Amount);
                        // Reads the same first matching segment as the grouping did, so this
                        // equals the group key.
                        var projectNumber = invoiceLines.SubAccount.Segments.First(x => x.segmentId == _config.ProjectNumberSegmentId).segmentValue;
                        var projectSegmentLevels = _projectSegmentsParser.Parse(projectNumber);
                        
                        _service.Import(new ImportCustomerInvoiceLinesModel(_config, customerInvoice, projectSegmentLevels, projectNumber, invoiceLinesSum));
                        processedAny = true;
                    }

                    // The attachment request uses a fresh endpoint without the LastModified and
                    // Released settings used for listing.
                    endpoint = new Endpoint(_config.Url, "v1/customerinvoice");
                    // Called once per document after all its groups, so a document split over
                    // several projects still yields one file.
                    ImportFile(endpoint, _config.CompanyId, customerInvoice.referenceNumber);
                }
            }

            return processedAny;
        }

        private bool ImportCreditNotes()
        {
            var processedAny = false;

            var endpoint = new Endpoint(_config.Url, "v1/customerCreditNote")
            {
                LastModified = _config.FetchFrom,
                Released = true
            };

            var models = _client.List<CustomerCreditNote>(endpoint).Result;

            foreach (var creditNote in models)
            {
                // Same flow as for invoices, reading the credit note's lines and building
                // ImportCustomerCreditNoteLinesModel records.
                if (creditNote.lines.Any(line => line.SubAccount.Segments?.Any(seg => seg.segmentId == _config.ProjectNumberSegmentId && !string.IsNullOrWhiteSpace(seg.segmentValue)) ?? false))
                {
                    foreach (var invLinesGroup in creditNote.lines.GroupBy(invoiceLine => invoiceLine.SubAccount.Segments?.FirstOrDefault(x => x.segmentId == _config.ProjectNumberSegmentId)?.segmentValue))
                    {
                        if (invLinesGroup.Key == null) continue;
                        var invoiceLines = invLinesGroup.First();
                        var invoiceLinesSum = invLinesGroup.Sum(p => p.Amount);
                        var projectNumber = invoiceLines.SubAccount.Segments.First(x => x.segmentId == _config.ProjectNumberSegmentId).segmentValue;
                        var projectSegmentLevels = _projectSegmentsParser.Parse(projectNumber);
                        
                        _service.Import(new ImportCustomerCreditNoteLinesModel(_config, creditNote, projectSegmentLevels, projectNumber, invoiceLinesSum));
                        processedAny = true;
                    }

                    endpoint = new Endpoint(_config.Url, "v1/customerCreditNote");
                    ImportFile(endpoint, _config.CompanyId, creditNote.referenceNumber);
                }
            }

            return processedAny;
        }

        /// <summary>
        /// Stores a document's PDF at most once. The method ends without importing if the reference
        /// is not a whole number, if a file is already stored for this company and document number,
        /// or if the download is empty.
        /// </summary>
        private void ImportFile(Endpoint endpoint, int companyId, string reference)
        {
            if (!int.TryParse(reference, out var documentNumber)) return;

            var checkIfExists = new ImportedInvoiceFileModel
            {
                CompanyId = companyId,
                DocumentNumber = documentNumber
            };
            if (_fileService.Exists(checkIfExists)) return;

            var attachment = new VismaNetApiClient.Attachment
            {
                Identification = reference
            };
            var pdf = _client.DownloadAttachment(endpoint,attachment).Result;

            if (pdf.Length == 0)
            {
                return;
            }

            var fileModel = new ImportedInvoiceFileModel
            {
                CompanyId = _config.CompanyId,
                DocumentNumber = documentNumber,
                Invoice = pdf
            };

            _fileService.Import(fileModel);
        }
    }
}
