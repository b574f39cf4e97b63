/*
 * Creates Beijer EDI note imports. AppliesTo accepts configs whose ResourceType equals
 * ImportEdiBeijerByggmaterial. Create builds a BeijerEdiImportConfig from the sync row and a
 * BeijerEdiParser. It then passes both, with the injected file system, EDI service, price updater,
 * supplier-name resolver and logger, to a new BeijerEdiImport.
 */
using System.IO.Abstractions;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Beijer.EdiNote;

public class BeijerEdiImportFactory : IExternalSyncFactory
{
    private readonly IFileSystem _fileSystem;
    private readonly IEdiService _ediService;
    private readonly IPriceUpdater _priceUpdater;
    private readonly ISupplierNameResolver _supplierNameResolver;
    private readonly ILogger<BaseEdiFileImport> _logger;

    public BeijerEdiImportFactory(IFileSystem fileSystem, IEdiService ediService, IPriceUpdater priceUpdater, ISupplierNameResolver supplierNameResolver, ILogger<BaseEdiFileImport> logger)
    {
        _fileSystem = fileSystem;
        _ediService = ediService;
        _priceUpdater = priceUpdater;
        _supplierNameResolver = supplierNameResolver;
        _logger = logger;
    }

    public bool AppliesTo(ExternalSyncConfig? externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportEdiBeijerByggmaterial;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var importConfig = new BeijerEdiImportConfig(syncConfig);
        // Unlike the Ahlsell parser, this one takes no config, so its parsing cannot depend on
        // sync parameters.
        var parser = new BeijerEdiParser(_logger);
        return new BeijerEdiImport(importConfig, parser, _fileSystem, _ediService, _priceUpdater, _supplierNameResolver, _logger);
    }
}
