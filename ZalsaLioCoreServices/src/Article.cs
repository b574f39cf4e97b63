/*
 * Declares the article service with its input and result shapes. Category and supplier results
 * share a nullable number, a name and a parameter string. The import model carries prices, VAT,
 * accounts and classification numbers, and every numeric one is nullable. Three import methods
 * take that model and return a bool, while the supplier and category methods take a nullable id
 * and a name.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.Article;

public interface IArticleCategoryModelResult
{
    int? CategoryNumber { get; }
    string Name { get; }
    string Parameter { get; }
}

public interface IArticleSupplierModelResult
{
    int? SupplierNumber { get; }
    string Name { get; }
    string Parameter { get; }
}

public interface IFindOrAddSupplierModel
{
    string SupplierName { get; }
}

public interface IImportMelroroArticleModel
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
    int? HouseWork { get; }
    int? HouseWorkType { get; }
    int? SupplierNo { get; }
    string Badge { get; }
    int? ArticleCategory { get; }
    int? Deleted { get; }
}

public interface IMelroroArticleService
{
    bool Import(IImportMelroroArticleModel model);
    bool ImportByArticleNo(IImportMelroroArticleModel model);
    /// <summary>
    /// Unlike the import methods, this returns the supplier result shape rather than a bool.
    /// </summary>
    IArticleSupplierModelResult FindOrAddSupplier(IFindOrAddSupplierModel model);
    bool ImportArticleWithParameterIdentification(IImportMelroroArticleModel dto);
    bool ImportArticleSupplierBySupplierIdentification(int? supplierIdentication, string supplierName);
    bool ImportArticleCategoryBySupplierIdentification(int? supplierIdentication, string categoryName);
    IEnumerable<IArticleCategoryModelResult> FindArticleCategoryBySupplierIdentification();
    IEnumerable<IArticleSupplierModelResult> ListArticleSuppliersWithSupplierIdentification();
}
