/*
 * Exposes one fetched Price as a price import row. Number, amount, price list, Guid and dates come
 * from the price, and company comes from the config on each read.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Prices;

internal class ImportPricesModel : IImportedPriceModel
{
    private readonly ImportPricesConfig _config;
    private readonly Price _price;

    public ImportPricesModel(ImportPricesConfig config, Price price)
    {
        _config = config;
        _price = price;
    }

    public int? Company => _config.CompanyId;
    public string No => _price.Number;
    public decimal? Price => _price.Price0;
    public string PriceList => _price.PriceList;
    /// <summary>
    /// default(int) makes this 0, not null.
    /// </summary>
    public int? NoDelete => default(int);
    public Guid? Guid => _price.Guid;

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
