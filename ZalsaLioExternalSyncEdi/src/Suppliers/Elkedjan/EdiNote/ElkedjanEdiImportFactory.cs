/*
 * Selects and builds the Elkedjan delivery-note import. AppliesTo matches a sync config by its
 * resource type. Create wraps that config in an Elkedjan config, creates a parser, and passes both
 * to a new import together with the injected services. Every import this factory creates gets the
 * same service and logger instances.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System.IO.Abstractions;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.EdiNote
{
    /// <summary>
    /// Creates the Elkedjan import for matching sync configs; each Create call builds a new config,
    /// parser and import.
    /// </summary>
    public class ElkedjanEdiImportFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly Shared.IPriceUpdater _priceUpdater;
        private readonly Shared.ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<Shared.EdiNote.BaseEdiFileImport> _logger;

        public ElkedjanEdiImportFactory(IFileSystem fileSystem,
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
            // ResourceType is stored as an int, so the enum value is cast before comparing, and
            // any other value gives false.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiElkjedjan; // Elkedjan
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // The config and parser are new on every call, so separate imports share only the
            // services injected into the factory.
            var config = new ElkedjanEdiImportConfig(syncConfig);
            // The parser takes only the logger, which logs under the BaseEdiFileImport category.
            var ediParser = new ElkedjanEdiParser(_logger);
            return new ElkedjanEdiImport(config, ediParser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
        }
    }
}
