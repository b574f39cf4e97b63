/*
 * Declares discount import. A row names an article, a customer and a price list under a nullable
 * company. Price, Discount and Coverage are plain decimals, while Start and End are nullable
 * dates. Both delete methods take only a company id.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedDiscount;

public interface IImportedDiscountModel
{
    int? Company { get; }
    string ArticleNumber { get; }
    string CustomerNumber { get; }
    decimal Price { get; }
    decimal Discount { get; }
    decimal Coverage { get; }
    int? NoDelete { get; }
    Guid? GuidId { get; }
    string PriceList { get; }
    DateTime? Start { get; }
    DateTime? End { get; }
}

public interface IImportedDiscountService
{
    void DeleteAll(int companyId);
    void DeleteAllWithExpiredEndingDate(int companyId);
    bool Import(IImportedDiscountModel model);
}
