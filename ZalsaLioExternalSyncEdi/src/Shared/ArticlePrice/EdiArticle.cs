/*
 * One article line read from a supplier price file: identifiers, name, unit, EAN, discount code
 * and optional sell and buy prices.
 */
namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    public class EdiArticle
    {
        public string ArticleNo { get; set; }
        public string Name { get; set; }
        public string Unit { get; set; }
        public string Ean { get; set; }
        public string DiscountCode { get; set; }
        public decimal? Price { get; set; }
        public decimal? PriceBuy;
    }
}
