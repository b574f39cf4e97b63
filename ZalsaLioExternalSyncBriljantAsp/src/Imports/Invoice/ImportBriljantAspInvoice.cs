/*
 * Pulls invoices from the Briljant repository starting from the stored sync key. It turns each one
 * into an ImportedInvoiceModel, with its project segments and a canceled flag, and passes it to
 * the imported invoice service. On a resync, the company's imported invoices are deleted first and
 * the config yields no sync key, so the fetch is unbounded. A run that imports anything stores the
 * highest Regunr it saw as the next sync key.
 */
using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.Invoice;

public class ImportBriljantAspInvoice : BaseExternalSync
{
    private readonly IBriljantAspRepository _briljantAspRepository;
    private readonly IImportedInvoiceService _importedInvoiceService;
    private readonly IProjectSegmentsParser _projectSegmentsParser;
    private readonly ILogger _logger;
    private readonly ImportBriljantAspInvoiceConfig _config;

    public ImportBriljantAspInvoice(IBriljantAspRepository briljantAspRepository, IImportedInvoiceService importedInvoiceService, IProjectSegmentsParser projectSegmentsParser, ILogger logger, ImportBriljantAspInvoiceConfig config)
    {
        _briljantAspRepository = briljantAspRepository;
        _importedInvoiceService = importedInvoiceService;
        _projectSegmentsParser = projectSegmentsParser;
        _logger = logger;
        _config = config;
    }

    public override IExternalSyncResult Run()
    {
        // A missing CompanyId falls back to 0 here. Resync also makes SyncKey null, so the fetch
        // below starts with no lower bound.
        if (_config.Resync)
            _importedInvoiceService.DeleteAll(_config.CompanyId ?? default);

        _logger.LogInformation($"Get Briljant invoices starting from {_config.SyncKey ?? default}");
        var briljantInvoices = _briljantAspRepository.GetInvoices(_config.SyncKey).ToList();
        _logger.LogInformation($"Get Briljant invoices completed with {briljantInvoices.Count} invoices");

        // Returning here leaves the stored sync key unchanged. It also keeps the Max call below
        // from running on an empty list.
        if (!briljantInvoices.Any())
            return NoChanges();

        // Canceled document numbers are fetched once per run. Each invoice is then checked against
        // this in-memory list.
        var canceledInvoices = _briljantAspRepository.GetCanceledInvoices().ToList();
        foreach (var briljantInvoice in briljantInvoices)
        {
            var projectSegments = _projectSegmentsParser.Parse(briljantInvoice.Project);
            var canceled = canceledInvoices.Contains(briljantInvoice.DocumentNo);
            _importedInvoiceService.Import(new ImportedInvoiceModel(briljantInvoice, projectSegments, _config, canceled));
        }

        _logger.LogInformation("Import completed");

        // The next run starts from the largest Regunr in this batch. For example, invoices with
        // Regunr 10, 14 and 12 store "14".
        return CompletedWithChanges(result => result.SyncKey(briljantInvoices.Max(i => i.Regunr).ToString()));
    }
}
