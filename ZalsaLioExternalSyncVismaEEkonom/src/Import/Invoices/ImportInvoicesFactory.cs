/*
 * Matches invoice sync configs and builds one ImportInvoices job per config. Each job gets a
 * VismaEEkonomiRepository authenticated through a fresh TokenManager, plus the factory's shared
 * service, segment parser and a typed logger. The factory holds only injected dependencies, so
 * each Create call is independent of earlier ones.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Invoices;

public class ImportInvoicesFactory : IExternalSyncFactory
{
    private readonly IImportedInvoiceService _service;
    /// <summary>
    /// Token store shared by every TokenManager built here; it is distinct from the per-job API
    /// repository.
    /// </summary>
    private readonly ITokenRepository _repository;
    private readonly IProjectSegmentsParser _projectSegmentsParser;
    /// <summary>
    /// Used only to make a logger per job, not a logger for the factory itself.
    /// </summary>
    private readonly ILoggerFactory _loggerFactory;

    public ImportInvoicesFactory(IImportedInvoiceService service, ITokenRepository repository,
        IProjectSegmentsParser projectSegmentsParser, ILoggerFactory loggerFactory)
    {
        _service = service;
        _repository = repository;
        _projectSegmentsParser = projectSegmentsParser;
        _loggerFactory = loggerFactory;
    }

    /// <summary>
    /// Builds its own token manager and API repository per job from Parameter1 to Parameter4 of the
    /// sync config. Null-forgiving operators leave these values unchecked.
    /// </summary>
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportInvoicesConfig(syncConfig);

        // Tokens are looked up and stored per company through the shared token store.
        var tokenManager = new TokenManager(config.IdentityBaseUrl!, config.CompanyId, _repository, "");

        var repository = new VismaEEkonomiRepository(config.BaseUrl!, tokenManager, config.ClientId!,
            config.ClientSecret!);

        // The same parser and service instances go to every job this factory creates; each logger
        // uses the ImportInvoices category.
        return new ImportInvoices(repository, _service, _projectSegmentsParser, config,
            _loggerFactory.CreateLogger<ImportInvoices>());
    }

    /// <summary>
    /// Picked only for configs whose ResourceType is 275.
    /// </summary>
    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaeEkonomiV2Invoice;
    }
}
