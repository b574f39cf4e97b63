/*
 * Creates Ahlsell EDI note imports. AppliesTo accepts configs whose ResourceType equals
 * ImportEdiAhlsell. Create builds an AhlsellImportConfig from the sync row and gives it, with the
 * shared logger, to an AhlsellEdiParser. It then passes the config, parser, file system, EDI
 * service, price updater and supplier-name resolver to a new AhlsellEdiImport.
 */
using System.IO.Abstractions;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.EdiNote;

public class AhlsellEdiImportFactory : IExternalSyncFactory
{
    private readonly IFileSystem _fileSystem;
    private readonly IEdiService _ediService;
    private readonly IPriceUpdater _priceUpdater;
    private readonly ISupplierNameResolver _supplierNameResolver;
    private readonly ILogger<BaseEdiFileImport> _logger;

    public AhlsellEdiImportFactory(IFileSystem fileSystem, IEdiService ediService, IPriceUpdater priceUpdater, ISupplierNameResolver supplierNameResolver, ILogger<BaseEdiFileImport> logger)
    {
        _fileSystem = fileSystem;
        _ediService = ediService;
        _priceUpdater = priceUpdater;
        _supplierNameResolver = supplierNameResolver;
        _logger = logger;
    }

    public bool AppliesTo(ExternalSyncConfig? externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiAhlsell;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var ahlsellImportConfig = new AhlsellImportConfig(syncConfig);
        // Parser and import share one config instance and one logger, so parser warnings are
        // logged under the BaseEdiFileImport category.
        var ediParser = new AhlsellEdiParser(_logger, ahlsellImportConfig);
        return new AhlsellEdiImport(ahlsellImportConfig, ediParser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
    }
}
