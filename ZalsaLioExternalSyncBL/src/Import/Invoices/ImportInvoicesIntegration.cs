/*
 * Imports customer invoices from the API, split by project. Run fetches the invoices dated from
 * FetchFrom to today and clears the company's earlier imported invoices on a manual resync. For
 * each invoice it then groups the sub-ledger entries by project id. It imports one model per
 * project, carrying the parsed segments and the negated sum of that project's amounts.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.Invoices
{
    public class ImportInvoicesIntegration : BaseExternalSync
    {
        private readonly ImportInvoicesConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedInvoiceService _service;
        private readonly IProjectSegmentsParser _parser;

        public ImportInvoicesIntegration(
            ImportInvoicesConfig config,
            IBjornLundenApiClient client,
            IImportedInvoiceService service,
            IProjectSegmentsParser parser)
        {
            _config = config;
            _client = client;
            _service = service;
            _parser = parser;
        }

        public override IExternalSyncResult Run()
        {
            // The fetch runs before DeleteAll, so a failing call throws before any earlier data is
            // removed. A null FetchFrom leaves the start date segment empty.
            var list = _client.List<InvoiceResponse>(new Endpoint(
                _config.Url,
                $"customerinvoice/date/{_config.FetchFrom?.ToString("yyyy-MM-dd")}/{DateTime.Now:yyyy-MM-dd}")).Result.ToList();

            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            var atLeastOneChange = false;

            foreach (var invoice in list)
            {
                // Entries without a project id are skipped, so an invoice that has none imports
                // nothing. Amounts are negated: entries of -100 and -50 on project P1 give a share
                // of 150.
                var fromProject = invoice.SubLedgerEntries
                    .Where(x => !string.IsNullOrEmpty(x.ProjectId))
                    .GroupBy(x => x.ProjectId)
                    .Select(group => new { ProjectId = group.Key, Summary = group.Sum(x => x.Amount) * -1, invoice });

                foreach (var group in fromProject)
                {
                    var segments = _parser.Parse(group.ProjectId);

                    _service.Import(new ImportInvoiceModel(invoice, _config, segments, group.ProjectId, group.Summary));
    
                    // A change is reported only when at least one project share has been imported.
                    atLeastOneChange = true;
                }
            }

            return Completed(atLeastOneChange);
        }
    }
}
