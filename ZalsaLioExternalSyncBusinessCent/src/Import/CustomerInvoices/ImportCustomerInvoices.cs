/*
 * Imports sales invoices from the remote API into the invoice store, together with their PDFs. Run
 * first clears the company's imported invoices when a resync is requested. It then lists the sales
 * invoices modified since a day before the fetch point. For each invoice it requests the matching
 * ledger entries, groups the customer rows by project, and imports one record per project. When
 * the invoice has a draft id and no stored file, it downloads the PDF. The config supplies the
 * URLs and company, the client does the requests, and the two services persist the records and
 * files.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Services.ImportedInvoiceFile;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using ZalsaLio.Core.SharedKernel.Odata.Filters;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CustomerInvoices
{
    public class ImportCustomerInvoices : BaseExternalSync
    {
        private readonly ImportCustomerInvoicesConfig _config;
        private readonly IBusinessCentralApiClient _client;
        private readonly IImportedInvoiceService _invoiceService;
        private readonly IImportedInvoiceFileService _pdfService;
        private readonly IProjectSegmentsParser _projectSegmentsParser;
        private readonly ILogger<ImportCustomerInvoices> _logger;

        public ImportCustomerInvoices(ImportCustomerInvoicesConfig config, IBusinessCentralApiClient client, IImportedInvoiceService invoiceService, IImportedInvoiceFileService pdfService, IProjectSegmentsParser projectSegmentsParser, ILogger<ImportCustomerInvoices> logger)
        {
            _config = config;
            _client = client;
            _invoiceService = invoiceService;
            _projectSegmentsParser = projectSegmentsParser;
            _logger = logger;
            _pdfService = pdfService;
        }
        public override IExternalSyncResult Run()
        {
            // On resync every stored invoice for the company is deleted before anything is
            // fetched, so the deletion stands even if the listing below then fails.
            if (_config.Resync)
            {
                _invoiceService.DeleteAll(_config.CompanyId);
            }

            // The filter keeps invoices whose systemModifiedAt is after FetchFrom in UTC minus one
            // day. For example, a FetchFrom of noon on the 10th requests changes since noon on the
            // 9th, so consecutive runs overlap.
            var endpoint = new Endpoint(_config.Url, "salesInvoices")
            {
                OdataFilter = new ODataFilter<SalesInvoice>(
                        DateGreaterThan<SalesInvoice>.
                            Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime().AddDays(-1)))
                    .Build()
            };

            // .Result blocks on the async call, and a failure here is not caught, so it ends the
            // run.
            var invoices = _client.List<SalesInvoice>(endpoint).Result.ToList();

            var hasImported = false;
            foreach (var invoice in invoices)
            {
                // For each invoice, this requests the ledger entries whose verification equals the
                // invoice's document number and whose account number starts with "3". The endpoint
                // variable is reassigned again below for the PDF download.
                endpoint = new Endpoint(_config.Url, "glEntries")
                {
                    OdataFilter = new ODataFilter<Verification>(
                            Equals<Verification>.Value(a => a.str_verification, invoice.DocumentNumber))
                        .And(StartsWith<Verification>.Value(b => b.str_account_number, "3")).Build()
                };

                IList<Verification> verifications;
                // A failed entry request is logged at debug level and the invoice is skipped, so
                // it does not set hasImported.
                try
                {
                    verifications = _client.List<Verification>(endpoint).Result.ToList();
                }
                catch (Exception e)
                {
                    _logger.LogDebug($"Error on behalf of BC API, skipping to the next invoice. Exception: {e.Message}");
                    continue;
                }

                // Only rows typed "Customer" or "Kund" are used, and each distinct Project value
                // gives one import.
                foreach (var grouped in verifications.Where(x => x.Type is "Customer" or "Kund").GroupBy(x => x.Project))
                {
                    // The group's first row stands for the whole group, and its Sum is overwritten
                    // in place with the negated group total. For example, rows of -100 and -50
                    // give 150.
                    var verification = grouped.First();
                    verification.Sum = grouped.Sum(p => p.Sum) * decimal.MinusOne;
                    var projectSegments = _projectSegmentsParser.Parse(verification.Project);

                    _invoiceService.Import(new ImportCustomerInvoicesModel(_config, invoice, verification, projectSegments));

                    // An invoice with an empty draft id still gets its record but no PDF.
                    if (invoice.DraftId == Guid.Empty)
                        continue;

                    // The invoice type picks the download entity. For an unknown type, continue
                    // inside the switch moves on to the next project group without a PDF.
                    switch (invoice.str_invoicetype)
                    {
                        case "Invoice":
                        case "Faktura":
                            endpoint = new Endpoint(_config.DownloadUrl, "salesInvoices")
                            {
                                EntityGuid = invoice.DraftId
                            };
                            break;
                        case "Credit Memo":
                        case "Kreditnota":
                        case "Credit_x0020_Memo":
                            endpoint = new Endpoint(_config.DownloadUrl, "salesCreditMemos")
                            {
                                EntityGuid = invoice.DraftId
                            };
                            break;
                        default:
                            continue;
                    }

                    // The existence check passes an empty byte array, since only company and
                    // document number are read from the model. A PDF is downloaded and stored only
                    // when none exists, and the check repeats for each project group.
                    if (!_pdfService.Exists(new ImportPdfModel(_config, invoice, Array.Empty<byte>())))
                    {
                        var pdf = _client.DownloadPdf(endpoint).Result;
                        _pdfService.Import(new ImportPdfModel(_config, invoice, pdf));
                    }

                }

                // This is reached once an invoice's entries were fetched, even when no group
                // matched.
                hasImported = true;
            }

            return Completed(hasImported);
        }
    }
}
