/*
 * Declares price import. A row ties an article number and a price-list name to a nullable company,
 * price and date range. DeleteByPriceListName is params, so it takes any number of list names,
 * including none.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedPrice;

public interface IImportedPriceModel
{
    string No { get; }
    int? Company { get; }
    string PriceList { get; }
    decimal? Price { get; }
    int? NoDelete { get; }
    Guid? Guid { get; }
    DateTime? Start { get; }
    DateTime? End { get; }
}

public interface IImportedPriceService
{
    void Import(IImportedPriceModel model);
    void DeleteAll(int companyId);
    void DeleteByPriceListName(params string[] priceLists);
    void DeleteAllWithExpiredEndingDate(int companyId);
}
