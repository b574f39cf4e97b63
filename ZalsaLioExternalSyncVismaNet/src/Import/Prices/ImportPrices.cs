/*
 * Imports customer price-class sales prices changed since the configured fetch-from date, first
 * deleting the company's imported prices when Resync is set. Null entries and prices with a blank
 * price code are dropped. Each distinct code is then passed to the price list service to be
 * created if missing. Only after that is each price imported, so the lists exist before the prices
 * that name them.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Prices;

public class ImportPrices : BaseExternalSync
{
    private readonly ImportPricesConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IImportedPriceService _service;
    private readonly IImportedPriceListService _priceListService;

    public ImportPrices(ImportPricesConfig config, IVismaNetApiClient client, IImportedPriceService service, IImportedPriceListService priceListService)
    {
        _config = config;
        _client = client;
        _service = service;
        _priceListService = priceListService;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var endpoint = new Endpoint(_config.Url, "v1/customerSalesPrice") { LastModified = _config.FetchFrom, PriceType = "CustomerPriceClass" };
        // A null result from the client is treated as an empty sequence, which leads to
        // Completed(false).
        var items = _client.List<ApiClient.Import.CustomerSalesPrice>(endpoint).Result ?? Enumerable.Empty<ApiClient.Import.CustomerSalesPrice>();
        var prices = items.Where(x => x != null && !string.IsNullOrWhiteSpace(x.priceCode)).ToList();

        // Create price lists for price classes if they do not exist
        foreach (var priceCode in prices.Select(x => x.priceCode).Distinct(StringComparer.OrdinalIgnoreCase))
        {
            // Codes are compared case-insensitively, so "A1" and "a1" produce one list named after
            // whichever spelling comes first.
            _priceListService.ImportIfMissing(new PriceCodePriceListModel(_config, priceCode));
        }

        var hasChanges = false;
        foreach (var price in prices)
        {
            _service.Import(new ImportPricesModel(_config, price));
            hasChanges = true;
        }

        return Completed(hasChanges);
    }
}
