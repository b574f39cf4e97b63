/*
 * Imports price lists from the price classes attached to active customers changed since the
 * configured fetch-from date. When Resync is set, the company's imported price lists are deleted
 * before the fetch. The result reports changes only if at least one price class was imported.
 */
using System.Linq;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.PriceLists;

public class ImportPriceLists : BaseExternalSync
{
    private readonly ImportPriceListsConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IImportedPriceListService _service;

    public ImportPriceLists(ImportPriceListsConfig config, IVismaNetApiClient client, IImportedPriceListService service)
    {
        _config  = config;
        _client  = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var endpoint = new Endpoint(_config.Url, "v1/customer") { LastModified = _config.FetchFrom, Active = true };
        var allItems = _client.List<Customer>(endpoint).Result;

        var hasChanges = false;
        // Customers without a price class are skipped, and classes are deduplicated by Id with the
        // first one kept, so a class shared by 10 customers is imported once.
        foreach (var priceClass in allItems.Select(x => x.PriceClass).Where(pc => pc is not null).GroupBy(pc => pc.Id).Select(g => g.First()).ToList())
        {
            _service.Import(new ImportPriceListsModel(_config, priceClass));
            hasChanges = true;
        }

        return Completed(hasChanges);
    }
}
