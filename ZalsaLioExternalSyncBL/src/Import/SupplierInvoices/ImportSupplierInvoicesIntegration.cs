/*
 * Imports supplier invoices for the configured date range, one row per project-tagged ledger
 * entry. It lists the invoices, clears the company's imports on resync, then for each invoice
 * fetches its journal verification and imports a model for every ledger entry carrying a project
 * id, parsed into segments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.SupplierInvoices;

public class ImportSupplierInvoicesIntegration : BaseExternalSync
{
    private readonly ImportSupplierInvoicesConfig _config;
    private readonly IBjornLundenApiClient _client;
    private readonly IImportedSupplierInvoiceService _service;
    private readonly IProjectSegmentsParser _projectSegmentsParser;

    public ImportSupplierInvoicesIntegration(
        ImportSupplierInvoicesConfig config,
        IBjornLundenApiClient client,
        IImportedSupplierInvoiceService service,
        IProjectSegmentsParser projectSegmentsParser)
    {
        _config = config;
        _client = client;
        _service = service;
        _projectSegmentsParser = projectSegmentsParser;
    }

    public override IExternalSyncResult Run()
    {
        string url = _config.Url;
        string resourceFormat = "{0}/{1}/{2:yyyy-MM-dd}";
        string resource = "supplierinvoice/date";
        
        // The start date is formatted before it reaches string.Format, so {1} takes the text as
        // is; a null FetchFrom leaves an empty segment, as in supplierinvoice/date//<today>, while
        // {2} formats DateTime.Now.
        var supplierInvoicesEndpoint = new Endpoint(url, string.Format(resourceFormat, resource, _config.FetchFrom?.ToString("yyyy-MM-dd"), DateTime.Now));
        
        var supplierInvoices = _client.List<SupplierInvoiceResponse>(supplierInvoicesEndpoint).Result.ToList();

        // On a resync the company's earlier imports are cleared once the invoice list is fetched,
        // so a list fetch that fails keeps them; a verification fetch that fails in the loop below
        // leaves the company with only the rows imported before it, until the next run.
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        bool hasChanges = false;
        foreach (var supplierInvoice in supplierInvoices)
        {
            // The journal id, entry id text and entry date together form the verification path, so
            // an invoice missing any of them is skipped and imports nothing.
            if (new[]{supplierInvoice.JournalId, supplierInvoice.JournalEntryId.ToString(), supplierInvoice.JournalEntryDate}.Any(x => string.IsNullOrWhiteSpace(x)))
            {
                continue;
            }
            
            string journalResource = $"journal/verification/{supplierInvoice.JournalId}/{supplierInvoice.JournalEntryId}/{supplierInvoice.JournalEntryDate}";
            
            var journalResponse = _client.Get<JournalResponse>(new Endpoint(_config.Url, journalResource)).Result;
            // Entries without a project id are dropped, so one invoice can yield several rows or
            // none.
            var ledgerEntriesWithProjectId = journalResponse.LedgerEntries.Where(x => !string.IsNullOrEmpty(x.ProjectId));

            foreach (var ledgerEntry in ledgerEntriesWithProjectId)
            {
                var projectSegments = _projectSegmentsParser.Parse(ledgerEntry.ProjectId);

                var model = new ImportSupplierInvoiceModel(supplierInvoice, _config, projectSegments, ledgerEntry);
                _service.Import(model);
                // Set per imported entry, so a run whose invoices carry no project-tagged entries
                // reports no changes.
                hasChanges = true;
            }
        }

        return Completed(hasChanges);
    }
}
