/*
 * Defines the Ahlsell article price import as a BaseArticlePriceImport that adds no behaviour of
 * its own. Its constructor passes the config, the article, imported-price and price-list services,
 * and the parser unchanged to the base.
 */
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.ArticlePrice;

public class AhlsellArticlePriceImport : BaseArticlePriceImport
{
    public AhlsellArticlePriceImport(IArticlePriceImportConfig config, IMelroroArticleService melroroArticleService, IImportedPriceService importedPriceService, IImportedPriceListService importedPriceListService, IArticlePriceParser articlePriceParser) : base(config, melroroArticleService, importedPriceService, importedPriceListService, articlePriceParser)
    {
    }
}
