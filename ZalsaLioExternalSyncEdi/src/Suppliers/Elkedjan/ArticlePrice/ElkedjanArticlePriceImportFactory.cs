/*
 * Creates Elkedjan price imports for sync records whose resource type is ImportPriceElkedjan. The
 * factory keeps the file system and three services from its constructor. Each Create call builds a
 * new config and parser from the given record and wires them into a new
 * ElkedjanArticlePriceImport. Created imports share only those injected services.
 */
using ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice;
using System.IO.Abstractions;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.ArticlePrice
{
    public class ElkedjanArticlePriceImportFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IMelroroArticleService _melroroArticleService;
        private readonly IImportedPriceService _importedPriceService;
        private readonly IImportedPriceListService _importedPriceListService;

        public ElkedjanArticlePriceImportFactory(IFileSystem fileSystem, IMelroroArticleService melroroArticleService, IImportedPriceService importedPriceService, IImportedPriceListService importedPriceListService)
        {
            _fileSystem = fileSystem;
            _melroroArticleService = melroroArticleService;
            _importedPriceService = importedPriceService;
            _importedPriceListService = importedPriceListService;
        }

        /// <summary>
        /// Create does not repeat this check, so calling it with another resource type still yields
        /// an Elkedjan import.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
            => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportPriceElkedjan;

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ElkedjanArticlePriceImportConfig(syncConfig);
            // The parser and the import receive the same config instance, so both read the same
            // file paths and settings.
            var parser = new ElkedjanArticlePriceParser(config, _fileSystem);

            return new ElkedjanArticlePriceImport(config, _melroroArticleService, _importedPriceService, _importedPriceListService, parser);
        }
    }
}
