/*
 * Runs one price list import. When the config asks for a resync, it first deletes all stored price
 * lists for the company. It then fetches price lists whose systemModifiedAt is later than
 * FetchFrom in UTC and passes each one to the price list service in the order returned. The result
 * reports whether at least one was imported.
 */
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.PriceLists;

public class ImportPriceLists : BaseExternalSync
{
    private readonly ImportPriceListsConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IImportedPriceListService _service;

    public ImportPriceLists(ImportPriceListsConfig config, IBusinessCentralApiClient client,
        IImportedPriceListService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
            _service.DeleteAll(_config.CompanyId);

        var endpoint = new Endpoint(_config.Url, "priceLists")
        {
            OdataFilter = new ODataFilter<PriceList>(DateGreaterThan<PriceList>
                .Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime())
            ).Build()
        };

        // .Result blocks until the request completes. A failed request surfaces as an
        // AggregateException before any import runs.
        var priceLists = _client.List<PriceList>(endpoint).Result;
        
        var hasResults = false;
        
        foreach (var priceList in priceLists)
        {
            _service.Import(new ImportPriceListsModel(priceList, _config));

            hasResults = true;
        }

        return Completed(hasResults);
    }
}
