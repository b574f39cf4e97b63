/*
 * Imports a supplier's article price file into articles and, optionally, a supplier price list.
 * Run first asks the parser for the article lines. It then finds or adds the supplier named in the
 * config and derives the price list number from that supplier's number. When ImportPricelist is
 * set, it makes sure the price list exists before the loop. Each article is then imported, and its
 * price is added to that list when the same flag is set. Derived classes supply the config,
 * services and parser through the constructor.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    public abstract class BaseArticlePriceImport : BaseExternalSync
    {
        private readonly IArticlePriceImportConfig _config;
        private readonly IMelroroArticleService _melroroArticleService;
        private readonly IImportedPriceService _importedPriceService;
        private readonly IImportedPriceListService _importedPriceListService;
        private readonly IArticlePriceParser _articlePriceParser;
        protected BaseArticlePriceImport(IArticlePriceImportConfig config, IMelroroArticleService melroroArticleService, IImportedPriceService importedPriceService, IImportedPriceListService importedPriceListService, IArticlePriceParser articlePriceParser)
        {
            _config = config;
            _melroroArticleService = melroroArticleService;
            _importedPriceService = importedPriceService;
            _importedPriceListService = importedPriceListService;
            _articlePriceParser = articlePriceParser;
        }

        public override IExternalSyncResult Run()
        {
            // A parse failure throws before any supplier lookup or write, so a bad file changes
            // nothing.
            if (!_articlePriceParser.TryParse(out var articles))
            {
                throw new UnknownFileFormatException();
            }

            // Price list number is the supplier number + 1000.
            var supplier = _melroroArticleService.FindOrAddSupplier(new FindOrAddSupplierModel(_config));
            // For example, supplier number 25 gives "1025". Because the sum is a lifted nullable,
            // a null supplier or supplier number makes the sum null rather than 1000.
            var pricelistNo = (1000 + supplier?.SupplierNumber).ToString();

            // The list is imported before the loop so that every price imported below refers to a
            // list number that already exists.
            if (_config.ImportPricelist)
            {
                // Make sure we have a pricelist for the supplier object.
                _importedPriceListService.Import(new ImportedPriceListModel(supplier,_config,pricelistNo));
            }

            foreach (var line in articles)
            {
                _melroroArticleService.Import(new EdiImportMelroroArticleModel(line, supplier, _config));

                if (_config.ImportPricelist)
                {
                    // Import the Price details.
                    _importedPriceService.Import(new ImportedPriceModel(_config, line, pricelistNo));
                }
            }

            // Reported for every successful parse, even when the parser yielded no articles.
            return CompletedWithChanges();
        }
    }
}
