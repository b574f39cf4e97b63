/*
 * Declares article import: a model keyed by number and nullable company, a lookup key with a
 * required company id, and a service whose Import returns a bool.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedArticle;

public interface IArticleGuidIdModel
{
    int CompanyId { get; }
    string ArticleNumber { get; }
}

public interface IImportedArticleModel
{
    string No { get; }
    int? CompanyId { get; }
    /// <summary>
    /// PriceBuy is a non-nullable decimal, unlike the other numbers here, so every implementation
    /// must supply a value.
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

public interface IImportedArticleService
{
    bool Import(IImportedArticleModel model);
    void DeleteAll(int companyId);
    /// <summary>
    /// The result is Guid?, so callers must handle null.
    /// </summary>
    Guid? GetGuidId(IArticleGuidIdModel model);
}
