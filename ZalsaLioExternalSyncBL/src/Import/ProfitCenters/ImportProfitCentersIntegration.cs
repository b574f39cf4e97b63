using System.Linq;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;

namespace ZalsaLio.ExternalSync.BL.Import.ProfitCenters;

public class ImportProfitCentersIntegration : BaseExternalSync
{
    private readonly ImportProfitCentersConfig _config;
    private readonly IBjornLundenApiClient _client;
    private readonly IImportedProfitCenterService _service;

    public ImportProfitCentersIntegration(
        ImportProfitCentersConfig config,
        IBjornLundenApiClient client,
        IImportedProfitCenterService service)
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        // Profit centres are read from the "costcenter" resource.
        var endpoint = new Endpoint(_config.Url, "costcenter");
        var listOfProfitCenters = _client.List<ProfitCenterResponse>(endpoint).Result.ToList();

        // An empty list reports no changes, and a resync keeps the earlier cost centres.
        if (!listOfProfitCenters.Any())
        {
            return NoChanges();
        }

        // Clearing runs only once the API has listed some, so a fetch that fails or lists none
        // keeps the company's imported cost centres.
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }
        
        foreach (var profitCenter in listOfProfitCenters)
        {
            _service.Import(new ImportProfitCenterModel(_config, profitCenter));
        }

        return CompletedWithChanges();
    }
}
