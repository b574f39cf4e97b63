/*
 * Exposes one fetched Price as a discount import row. Article, customer, price, Guid and dates
 * come from the price, and company comes from the config on each read. Discount and coverage are
 * fixed at 0, and price list is null.
 */
using System;
using ZalsaLio.Core.Services.ImportedDiscount;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Discounts;

internal class ImportDiscountsModel : IImportedDiscountModel
{
    private readonly ImportDiscountsConfig _config;
    private readonly Price _price;

    public ImportDiscountsModel(ImportDiscountsConfig config, Price price)
    {
        _config = config;
        _price = price;
    }
    
    public int? Company => _config.CompanyId;
    public string ArticleNumber => _price.Number;
    public string CustomerNumber => _price.SalesCode;
    public decimal Price => _price.Price0;
    public decimal Discount => 0;
    public decimal Coverage => 0;
    /// <summary>
    /// default(int) makes this 0, not null.
    /// </summary>
    public int? NoDelete => default(int);
    public Guid? GuidId => _price.Guid;
    public string PriceList => null;
    public DateTime? Start => ParseDate(_price.StartingDate);
    public DateTime? End => ParseDate(_price.EndingDate);

    /// <summary>
    /// Returns null when the text does not parse under the current culture or parses to
    /// DateTime.MinValue.
    /// </summary>
    private static DateTime? ParseDate(string date)
    {
        var isParsed = DateTime.TryParse(date, out var dateTime);
        if (!isParsed || dateTime == DateTime.MinValue) return null;

        return dateTime;
    }
}
