/*
 * Builds Lundagrossisten EDI import jobs. AppliesTo picks records by resource type, and Create
 * wraps each matching record in a new config, an XML-based parser and an import. The file system,
 * EDI service, price updater, supplier name resolver and logger are injected once and shared by
 * every import this factory produces.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System.IO.Abstractions;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Lundagrossisten.EdiNote
{
    public class LundagrossistenEdiImportFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly Shared.IPriceUpdater _priceUpdater;
        private readonly Shared.ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<Shared.EdiNote.BaseEdiFileImport> _logger;

        public LundagrossistenEdiImportFactory(IFileSystem fileSystem,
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
            // Only ResourceType decides the match, compared with the enum member cast to int.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiLundagrossiten; // Lundagrossisten
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new LundagrossistenEdiImportConfig(syncConfig);
            // Unlike the Lindab and Onninen parsers, this parser's constructor takes only the
            // logger and no config.
            var ediParser = new LundagrossistenEdiParser(_logger);
            return new LundagrossistenEdiImport(config, ediParser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }
}
