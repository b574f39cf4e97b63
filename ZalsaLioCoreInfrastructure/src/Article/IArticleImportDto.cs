/*
 * Describes one article row handed to the article repository's import methods, with prices,
 * accounting account strings, and supplier and category references.
 */
namespace ZalsaLio.Core.Infrastructure.Article
{
    public interface IArticleImportDto
    {
        string UnitName { get; }
        decimal? Price { get; }
        decimal? PriceBuy { get; }
        string Name { get; }
        string ArticleNo { get; }
        int? CompanyId { get; }
        decimal? VatPercent { get; }
        string SalesAccount { get; }
        string ConstructionAccount { get; }
        string EuAccount { get; }
        string EuVatAccount { get; }
        string ExportAccount { get; }
        string PurchaseAccount { get; }
        string StockAccount { get; }
        /// <summary>
        /// HouseWork, HouseWorkType and Deleted are nullable ints rather than bools, so a missing
        /// value stays distinct from zero.
        /// </summary>
        int? HouseWork { get; }
        int? HouseWorkType { get; }
        int? SupplierNo { get; }
        string Badge { get; }
        int? ArticleCategory { get; }
        int? Deleted { get; }
    }
}
