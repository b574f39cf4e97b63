/*
 * Registers and builds the EDI note import for one supplier. AppliesTo selects records whose
 * ResourceType equals this supplier's ExternalSyncType. Create gives the parser and the import one
 * shared config built from the record, and passes through the injected file system, EDI service,
 * price updater, name resolver and logger. The import subclass only sets code page 1252 and a
 * fixed supplier name on top of BaseEdiFileImport.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using ZalsaLio.ExternalSync.Edi.Suppliers.Copiax.EdiNote;
using System.IO.Abstractions;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Copiax.EdiNote
{
    public class CopiaxEdiImportFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly IPriceUpdater _priceUpdater;
        private readonly ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<BaseEdiFileImport> _logger;

        public CopiaxEdiImportFactory(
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
            // ResourceType is an int column, hence the cast; any other type returns false.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiCopiax;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new CopiaxEdiImportConfig(syncConfig);
            // The parser logs through the same logger typed for BaseEdiFileImport that the import
            // receives.
            var parser = new CopiaxEdiParser(_logger, config);
            return new CopiaxEdiImport(config, parser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }

    public class CopiaxEdiImport : BaseEdiFileImport
    {
        public CopiaxEdiImport(
            IEdiImportConfig config,
            IEdiParser ediParser,
            IFileSystem fileSystem,
            IEdiService ediService,
            IPriceUpdater priceUpdater,
            ISupplierNameResolver supplierNameResolver,
            ILogger<BaseEdiFileImport> logger)
            : base(config, ediParser, fileSystem, ediService, priceUpdater, supplierNameResolver, logger)
        {
            // Assigned after the base constructor, so this value replaces whatever encoding the
            // base set.
            DefaultEncoding = System.Text.Encoding.GetEncoding(1252);
        }

        protected override string DefaultSupplierName => "Copiax";
    }
}
