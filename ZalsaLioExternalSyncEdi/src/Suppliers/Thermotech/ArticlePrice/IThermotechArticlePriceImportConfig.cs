/*
 * Adds article and discount file settings to the shared article price import config.
 */
using ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice;


namespace ZalsaLio.ExternalSync.Edi.Suppliers.Thermotech.ArticlePrice
{
    public interface IThermotechArticlePriceImportConfig : IArticlePriceImportConfig
    {
        string ArticleFile { get; }
        string DiscountFile { get; }
    }
}
