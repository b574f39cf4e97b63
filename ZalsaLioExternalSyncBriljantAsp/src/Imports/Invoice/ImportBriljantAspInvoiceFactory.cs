/*
 * Connects the Briljant invoice import to the external sync framework. AppliesTo selects configs
 * whose resource type is ImportBriljantASPInvoice. Create wraps the config, opens a repository
 * with that config's SOAP endpoint, credentials and client id, and builds an
 * ImportBriljantAspInvoice from it. The invoice service, parser and logger are shared by every
 * sync this factory creates, while the config wrapper and repository are new for each call.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.Invoice;

public class ImportBriljantAspInvoiceFactory : IExternalSyncFactory
{
    private readonly IBriljantAspRepositoryFactory _briljantAspRepositoryFactory;
    private readonly IImportedInvoiceService _importedInvoiceService;
    private readonly IProjectSegmentsParser _projectSegmentsParser;
    private readonly ILogger _logger;

    public ImportBriljantAspInvoiceFactory(IBriljantAspRepositoryFactory briljantAspRepositoryFactory, IImportedInvoiceService importedInvoiceService, IProjectSegmentsParser projectSegmentsParser, ILogger<ImportBriljantAspInvoiceFactory> logger)
    {
        _briljantAspRepositoryFactory = briljantAspRepositoryFactory;
        _importedInvoiceService = importedInvoiceService;
        _projectSegmentsParser = projectSegmentsParser;
        // The import receives this factory-typed logger, so its messages are logged under the
        // factory's category.
        _logger = logger;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBriljantASPInvoice;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportBriljantAspInvoiceConfig(syncConfig);
        return new ImportBriljantAspInvoice(
            _briljantAspRepositoryFactory.Create(config.SoapEndpoint, config.SoapUsername, config.SoapPassword, config.ClientId),
            _importedInvoiceService,
            _projectSegmentsParser,
            _logger,
            config);
    }
}
