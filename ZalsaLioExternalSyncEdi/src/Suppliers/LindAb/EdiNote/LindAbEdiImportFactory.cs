/*
 * Builds Lindab EDI import jobs from external-sync records. A caller asks AppliesTo whether a
 * record belongs to this supplier, then calls Create. Create wires a new config, parser and import
 * around the services this factory holds. The file system, EDI service, price updater, name
 * resolver and logger are shared by every import it creates, while config and parser are fresh per
 * call.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System.IO.Abstractions;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.LindAb.EdiNote
{
    public class LindAbEdiImportFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly Shared.IPriceUpdater _priceUpdater;
        private readonly Shared.ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<Shared.EdiNote.BaseEdiFileImport> _logger;

        public LindAbEdiImportFactory(
            IFileSystem fileSystem,
            IEdiService ediService,
            Shared.IPriceUpdater priceUpdater,
            Shared.ISupplierNameResolver supplierNameResolver,
            ILogger<Shared.EdiNote.BaseEdiFileImport> logger)
        {
            _fileSystem = fileSystem;
            _ediService = ediService;
            _priceUpdater = priceUpdater;
            _supplierNameResolver = supplierNameResolver;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // The match rests only on ResourceType, compared against the enum value cast to int.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiLindab; // Lind AB
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new LindAbEdiImportConfig(syncConfig);
            // The parser gets the same config instance as the import, and the import-typed logger
            // also serves as its plain ILogger.
            var ediParser = new LindAbEdiParser(_logger, config);
            return new LindAbEdiImport(config, ediParser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }
}
