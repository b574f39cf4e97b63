/*
 * Binds the shared article price import to Elkedjan without adding behaviour. The constructor only
 * forwards the config, the article service, the imported price and price list services and the
 * parser to BaseArticlePriceImport. All import logic therefore lives in the base class and in the
 * parser it is given.
 */
using ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.ArticlePrice
{
    public class ElkedjanArticlePriceImport : BaseArticlePriceImport
    {
        public ElkedjanArticlePriceImport(IArticlePriceImportConfig config,
                                          IMelroroArticleService melroroArticleService,
                                          IImportedPriceService importedPriceService,
                                          IImportedPriceListService importedPriceListService,
                                          IArticlePriceParser articlePriceParser)
            : base(config, melroroArticleService, importedPriceService, importedPriceListService, articlePriceParser)
        {
        }
    }
}
