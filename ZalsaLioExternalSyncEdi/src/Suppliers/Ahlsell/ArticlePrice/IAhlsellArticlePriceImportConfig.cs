/*
 * Builds on the Elkedjan config and redeclares ArticleFile and DiscountFile, which hide the
 * inherited members.
 */
using ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.ArticlePrice;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.ArticlePrice
{
    public interface IAhlsellArticlePriceImportConfig : IElkedjanArticlePriceImportConfig
    {
        string ArticleFile { get; }
        string DiscountFile { get; }
    }
}
