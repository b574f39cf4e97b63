/*
 * Creates Ahlsell price imports. AppliesTo selects configs whose ResourceType equals
 * ImportPriceAhlsell, and Create builds a new set of objects on each call: the config wraps the
 * sync row, the parser reads through the shared IFileSystem using that config, and the import
 * receives the same config, the parser and the injected article, price and price-list services.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using System.IO.Abstractions;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.ArticlePrice;

public class AhlsellArticlePriceImportFactory : IExternalSyncFactory
{
    private readonly IFileSystem _fileSystem;
    private readonly IMelroroArticleService _melroroArticleService;
    private readonly IImportedPriceService _importedPriceService;
    private readonly IImportedPriceListService _importedPriceListService;

    public AhlsellArticlePriceImportFactory(IFileSystem fileSystem,
        IMelroroArticleService melroroArticleService,
        IImportedPriceService importedPriceService,
        IImportedPriceListService importedPriceListService)
    {
        _fileSystem = fileSystem;
        _melroroArticleService = melroroArticleService;
        _importedPriceService = importedPriceService;
        _importedPriceListService = importedPriceListService;
    }

    public bool AppliesTo(ExternalSyncConfig? externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportPriceAhlsell;
    }

    /// <summary>
    /// Create does not call AppliesTo itself, so it builds an Ahlsell import for any config it is
    /// given.
    /// </summary>
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var importConfig = new AhlsellArticlePriceImportConfig(syncConfig);
        var ediParser = new AhlsellArticlePriceParser(importConfig, _fileSystem);
        return new AhlsellArticlePriceImport(importConfig, _melroroArticleService, _importedPriceService, _importedPriceListService, ediParser);
    }
}
