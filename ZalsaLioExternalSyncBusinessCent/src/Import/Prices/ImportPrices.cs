/*
 * Runs one price import from the remote prices endpoint. It can first clear the company's stored
 * prices, then fetches prices changed after FetchFrom and keeps those whose sales type is listed
 * in Dimension. It can also drop prices not in force today, and passes each remaining price to the
 * price service. The result only says whether at least one price was imported.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Prices;

public class ImportPrices : BaseExternalSync
{
    private readonly ImportPricesConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IImportedPriceService _service;

    public ImportPrices(ImportPricesConfig config, IBusinessCentralApiClient client, IImportedPriceService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
            _service.DeleteAll(_config.CompanyId);

        // Only prices whose date_modified is later than FetchFrom, converted to UTC, are
        // requested.
        var endpoint = new Endpoint(_config.Url, "prices")
        {
            OdataFilter = new ODataFilter<Price>(DateGreaterThan<Price>.Value(x => x.date_modified, _config.FetchFrom.ToUniversalTime()))
                .Build()
        };

        // .Result blocks until the fetch ends, and a failed request surfaces as an
        // AggregateException. With no configured dimensions Contains is always false, so nothing
        // is kept.
        var prices = _client.List<Price>(endpoint)
            .Result
            .Where(x => _config.Dimension.Contains(x.SalesType))
            .ToList();

        if (_config.DeleteArticlesWithEndingDate)
        {
            _service.DeleteAllWithExpiredEndingDate(_config.CompanyId);

            // A price is removed if it starts after today, or ends before today with a parseable
            // end date. For example, a start of tomorrow or an end of yesterday is dropped. An
            // empty or unparseable date becomes MinValue, so such a price is kept.
            var pricesToRemove = prices.Where(x =>
                ParseDateOrMin(x.StartingDate) > DateTime.Today || (ParseDateOrMin(x.EndingDate) < DateTime.Today &&
                                                                    ParseDateOrMin(x.EndingDate) !=
                                                                    DateTime.MinValue));
            // Except also yields distinct elements, so entries equal under Price's equality appear
            // only once.
            prices = prices.Except(pricesToRemove).ToList();
        }

        var hasResults = false;
        
        foreach (var price in prices)
        {
            _service.Import(new ImportPricesModel(_config, price));

            hasResults = true;
        }

        return Completed(hasResults);
    }

    private static DateTime ParseDateOrMin(string value)
    {
        return DateTime.TryParse(value, out var date) ? date : DateTime.MinValue;
    }
}
