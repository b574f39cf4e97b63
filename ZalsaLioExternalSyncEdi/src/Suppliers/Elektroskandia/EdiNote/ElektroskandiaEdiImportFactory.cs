/*
 * Builds Elektroskandia delivery-note imports. AppliesTo selects a sync config by comparing its
 * ResourceType, and Create turns that config into an ElektroskandiaEdiImportConfig, an
 * ElektroskandiaEdiParser and an ElektroskandiaEdiImport. The file system, EDI service, price
 * updater, supplier name resolver and logger come from the constructor and are reused for every
 * import this factory creates.
 */
using System.IO.Abstractions;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elektroskandia.EdiNote
{
    /// <summary>
    /// Builds the Elektroskandia EDI note import for sync configs whose ResourceType is 157.
    /// </summary>
    public class ElektroskandiaEdiImportFactory : IExternalSyncFactory
    {
        /// <summary>
        /// These are set once by the constructor and never reassigned.
        /// </summary>
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly IPriceUpdater _priceUpdater;
        private readonly ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<BaseEdiFileImport> _logger;

        public ElektroskandiaEdiImportFactory(IFileSystem fileSystem,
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

        /// <summary>
        /// Only ResourceType is compared. No other property of the config affects the match.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
            => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiElektroskandia;

        /// <summary>
        /// A new config and parser are built on every call. The parser and the import share the
        /// logger injected for BaseEdiFileImport.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Create does not repeat the AppliesTo check, so any config given here is built into
            // an Elektroskandia import.
            var config = new ElektroskandiaEdiImportConfig(syncConfig);
            var parser = new ElektroskandiaEdiParser(_logger);

            // Only the import receives the config. The parser is built from the logger alone.
            return new ElektroskandiaEdiImport(config, parser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }
}
