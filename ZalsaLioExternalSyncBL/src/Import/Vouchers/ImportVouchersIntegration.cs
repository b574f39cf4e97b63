/*
 * Imports journal entries from the accounting API as vouchers. Run fetches every page of entries
 * from FetchFrom up to today, newest first, clears the company's vouchers on a resync, and imports
 * one row for each ledger entry that has a project and is not on an excluded account.
 */
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using System;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ProjectSegments;

namespace ZalsaLio.ExternalSync.BL.Import.Vouchers;

public class ImportVouchersIntegration : BaseExternalSync
{
    private readonly ImportVouchersConfig _config;
    private readonly IBjornLundenApiClient _client;
    private readonly IImportedVoucherService _service;
    private readonly IProjectSegmentsParser _projectSegmentsParser;


    public ImportVouchersIntegration(
        ImportVouchersConfig config,
        IBjornLundenApiClient client,
        IImportedVoucherService service,
        IProjectSegmentsParser projectSegmentsParser)
    {
        _config = config;
        
        _client = client;
        _service = service;
        _projectSegmentsParser = projectSegmentsParser;
    }

    public override IExternalSyncResult Run()
    {
        // A null FetchFrom sends an empty startdate, and enddate is always today's local date as
        // yyyy-MM-dd.
        var endpoint = new Endpoint(_config.Url, "journal/entry/batch")
        {
            Querystring = $"sortorder=desc&startdate={_config.FetchFrom?.ToString("yyyy-MM-dd")}&enddate={DateTime.Now:yyyy-MM-dd}"
        };

        // Blocks on the async paged fetch until every page has been read.
        var journalEntries = _client.ListWithPaging<JournalResponse>(endpoint).Result.ToList();

        if (!journalEntries.Any())
        {
            return NoChanges();
        }

        // Deletion runs once the fetch has listed some entries, so after a resync the company
        // holds only what this run imports, and a fetch that fails or lists none keeps the earlier
        // vouchers.
        if (_config.Resync)
            _service.DeleteAll(_config.CompanyId);

        foreach (var journal in journalEntries)
        {
            // Rows restart at 1 for each journal entry and count only the kept ledger entries, so
            // skipped entries leave no gaps.
            var lineNumber = 1;

            // Skips entries with an empty project id or an excluded account; ExcludedAccounts is
            // parsed again for each check.
            foreach (var ledgerEntry in journal.LedgerEntries.Where(x => !string.IsNullOrEmpty(x.ProjectId) && !_config.ExcludedAccounts.Contains(x.AccountId)))
            {
                var projectSegments = _projectSegmentsParser.Parse(ledgerEntry.ProjectId);
                var model = new ImportVoucherModel(_config, journal, ledgerEntry, lineNumber, projectSegments);
                _service.Import(model);
                lineNumber++;
            }
        }
        return CompletedWithChanges();
    }
}
