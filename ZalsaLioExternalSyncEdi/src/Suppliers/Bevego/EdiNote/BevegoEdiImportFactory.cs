/*
 * Picks out and assembles the import for one supplier's EDI notes. AppliesTo accepts sync records
 * whose ResourceType equals this supplier's ExternalSyncType value. Create wraps the record in a
 * config, builds a parser over that same config, and passes both to the import. The import also
 * receives the injected file system, EDI service, price updater, name resolver and logger. The
 * import class itself only fixes the text encoding and the supplier name, and leaves reading,
 * parsing and saving to BaseEdiFileImport.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System.IO.Abstractions;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Bevego.EdiNote
{
    public class BevegoEdiImportFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly IPriceUpdater _priceUpdater;
        private readonly ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<BaseEdiFileImport> _logger;

        public BevegoEdiImportFactory(
            IFileSystem fileSystem,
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
        {
            // ResourceType is held as an int, so the enum member is cast before comparing; any
            // other value gives false.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiBevego;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new BevegoEdiImportConfig(syncConfig);
            // The parser is given the logger typed for BaseEdiFileImport, so its warnings are
            // written under that category.
            var parser = new BevegoEdiParser(_logger, config);
            return new BevegoEdiImport(config, parser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }

    public class BevegoEdiImport : BaseEdiFileImport
    {
        public BevegoEdiImport(
            IEdiImportConfig config,
            IEdiParser ediParser,
            IFileSystem fileSystem,
            IEdiService ediService,
            IPriceUpdater priceUpdater,
            ISupplierNameResolver supplierNameResolver,
            ILogger<BaseEdiFileImport> logger)
            : base(config, ediParser, fileSystem, ediService, priceUpdater, supplierNameResolver, logger)
        {
            // This runs after the base constructor has finished, so it replaces any
            // DefaultEncoding the base set with code page 1252.
            DefaultEncoding = System.Text.Encoding.GetEncoding(1252);
        }

        protected override string DefaultSupplierName => "Bevego";
    }
}
