/*
 * Imports dimension values for one company from the remote dimensions endpoint into the
 * profit-centre store. When a resync is requested, it first clears that company's records. Each
 * fetched item is wrapped in ImportCostCentersModel and passed to the service's Import.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CostCenters;

public class ImportCostCenters : BaseExternalSync
{
    private readonly ImportCostCentersConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IImportedProfitCenterService _service;

    public ImportCostCenters(
        ImportCostCentersConfig config,
        IBusinessCentralApiClient client,
        IImportedProfitCenterService importedAccountService
    )
    {
        _config = config;
        _client = client;
        _service = importedAccountService;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        Endpoint endpoint;
        var count = false;
        {
            endpoint = new Endpoint(_config.Url, "dimensions")
            {
                OdataFilter = new ODataFilter<Dimension>(
                    DateGreaterThan<Dimension>.Value(a => a.time_modified, _config.FetchFrom.ToUniversalTime()))
                        .And(Equals<Dimension>.Value(x => x.str_dimension, _config.Dimension))
                .Build()
            };

            // Blocks on the list call. An error surfaces as an AggregateException, after any
            // DeleteAll has already run.
            foreach (var dimension in _client.List<Dimension>(endpoint).Result)
            {
                _service.Import(new ImportCostCentersModel(dimension, _config));
                count = true;
            }
        }

        return Completed(count, null);
    }
}
