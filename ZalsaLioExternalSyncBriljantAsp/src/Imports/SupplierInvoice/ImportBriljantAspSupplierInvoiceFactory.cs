/*
 * Matches sync configs whose resource type is BriljantAspSupplierInvoice and turns them into an
 * import job. Create wraps the config, then asks the repository factory for a repository built
 * from the config's endpoint, credentials and client id, so each job gets its own SOAP client.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.SupplierInvoice
{
    public class ImportBriljantAspSupplierInvoiceFactory : IExternalSyncFactory
    {
        private readonly IBriljantAspRepositoryFactory _briljantAspRepositoryFactory;
        private readonly IImportedSupplierInvoiceService _importedSupplierInvoiceService;
        private readonly ILogger _logger;

        public ImportBriljantAspSupplierInvoiceFactory(
            IBriljantAspRepositoryFactory briljantAspRepositoryFactory,
            IImportedSupplierInvoiceService importedSupplierInvoiceService,
            ILogger<ImportBriljantAspSupplierInvoiceFactory> logger)
        {
            _briljantAspRepositoryFactory = briljantAspRepositoryFactory;
            _importedSupplierInvoiceService = importedSupplierInvoiceService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ImportResourceType.BriljantAspSupplierInvoice;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportBriljantAspSupplierInvoiceConfig(syncConfig);
            // The repository and its SOAP client are created here, before the job runs, so
            // endpoint problems surface at creation. The typed logger is handed to the job as a
            // plain ILogger.
            return new ImportBriljantAspSupplierInvoice(_briljantAspRepositoryFactory.Create(config.SoapEndpoint, config.SoapUsername, config.SoapPassword, config.ClientId), _importedSupplierInvoiceService, _logger, config);
        }
    }
}
