/*
 * One imported article with its purchase price, VAT percent, account strings and house work
 * values.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedArticle
{
    public interface IImportedArticleDto
    {
        string No { get; }
        int? CompanyId { get; }
        /// <summary>
        /// PriceBuy is the only non-nullable number here; every other numeric value may be null.
        /// </summary>
        decimal PriceBuy { get; }
        string Name { get; }
        int? NoDelete { get; }
        Guid? GuidId { get; }
        decimal? VatPercent { get; }
        string SalesAccount { get; }
        string ConstructionAccount { get; }
        string EuAccount { get; }
        string EuVatAccount { get; }
        string ExportAccount { get; }
        string PurchaseAccount { get; }
        string StockAccount { get; }
        int? HouseWork { get; }
        int? HouseWorkType { get; }
    }
}
