/*
 * Lets the sync strategy find the Onninen note import. AppliesTo matches a config by its resource
 * type, and Create builds a new Onninen config, parser and import for each sync config. The file
 * system, EDI service, price updater, resolver and logger are injected once and shared by every
 * import it creates.
 */
using System.IO.Abstractions;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Onninen.EdiNote
{
    /// <summary>
    /// Builds the Onninen EDI note import for sync configs whose ResourceType is 242.
    /// </summary>
    public class OnninenEdiImportFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly IPriceUpdater _priceUpdater;
        private readonly ISupplierNameResolver _supplierNameResolver;
        /// <summary>
        /// The logger is typed for the base import class, so the same instance can be given to both
        /// the parser and the import.
        /// </summary>
        private readonly ILogger<BaseEdiFileImport> _logger;

        public OnninenEdiImportFactory(IFileSystem fileSystem,
                                       IEdiService ediService,
                                       IPriceUpdater priceUpdater,
                                       ISupplierNameResolver supplierNameResolver,
                                       ILogger<BaseEdiFileImport> logger)
        {
            _fileSystem = fileSystem;
            _ediService = ediService;
            _priceUpdater = priceUpdater;
            _supplierNameResolver = supplierNameResolver;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
            => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiOnninen;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // The config and parser depend on the sync config, so they are built on every call.
            // The injected services are passed on unchanged.
            var config = new OnninenEdiImportConfig(syncConfig);
            var parser = new OnninenEdiParser(_logger, config);

            return new OnninenEdiImport(config, parser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }
}
