/*
 * Maps one customer sales price to the imported price model. Item id, price, price code (used as
 * the list), effective date and expiration date come from the price, and the company comes from
 * the config. NoDelete and Guid stay null.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Prices;

internal class ImportPricesModel : IImportedPriceModel
{
    public int? Company => _config.CompanyId;
    public string No => _price.inventoryId;
    public decimal? Price => _price.price;
    public string PriceList => _price.priceCode;
    public int? NoDelete => null;
    public Guid? Guid => null;
    public DateTime? Start => _price.effectiveDate;
    public DateTime? End => _price.expirationDate;

    private readonly ImportPricesConfig _config;
    private readonly CustomerSalesPrice _price;

    public ImportPricesModel(ImportPricesConfig config, CustomerSalesPrice price)
    {
        _config = config;
        _price = price;
    }
}
