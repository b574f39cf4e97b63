/*
 * Plain data holder with ten settable properties and no logic. Numeric codes and prices are
 * nullable, so a missing value reads as null rather than zero.
 */
namespace ZalsaLio.EntityFramework.Queries
{
    public class PreInvoiceLineManualArticleDtoResult
    {
        public int? Unit { get; set; }
        public string UnitName { get; set; }
        public decimal? PriceBuy { get; set; }
        public decimal? Price { get; set; }
        public string ArticleNo { get; set; }
        public string Name { get; set; }
        public int? Supplier { get; set; }
        public int? ProductType { get; set; }
        public string ImportedArticleNo { get; set; }
        public string ImportedName { get; set; }
    }
}
