/*
 * Builds Dahl delivery-note imports. AppliesTo picks a sync config by its ResourceType. Create
 * wraps that config in a DahlEdiImportConfig, builds a DahlEdiParser from it, and hands the
 * config, the parser and the injected services to a new DahlEdiImport. The services are held in
 * fields and shared by every import this factory creates, while the config and parser are new on
 * each call.
 */
using System.IO.Abstractions;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Dahl.EdiNote
{
    /// <summary>
    /// Builds the Dahl EDI note import for sync configs whose ResourceType is 148.
    /// </summary>
    public class DahlEdiImportFactory : IExternalSyncFactory
    {
        /// <summary>
        /// These are set once by the constructor and passed on unchanged to each import.
        /// </summary>
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly IPriceUpdater _priceUpdater;
        private readonly ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<BaseEdiFileImport> _logger;

        public DahlEdiImportFactory(IFileSystem fileSystem,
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
            => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiDahl;

        /// <summary>
        /// Create does not check ResourceType itself, so it builds a Dahl import from whatever
        /// config it is given.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new DahlEdiImportConfig(syncConfig);
            // Unlike the other EDI factories shown, the Dahl parser also receives the config.
            var parser = new DahlEdiParser(_logger, config);

            // The same config instance reaches both the parser and the import.
            return new DahlEdiImport(config, parser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }
}
