using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL.Import.CostBearers
{
    /// <summary>
    /// Fetches all Company's cost bearers as profit centres from the API and imports them to imported profit centre.
    /// </summary>
    public class ImportCostBearersIntegration : BaseExternalSync
    {
        private readonly ImportCostBearersConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedProfitCenterService _service;

        public ImportCostBearersIntegration(ImportCostBearersConfig config, IBjornLundenApiClient client, IImportedProfitCenterService service)
        {
            _config = config;
            _client = client;
            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            // .Result blocks until the request ends. A failed request surfaces as an
            // AggregateException and stops the run.
            var costBearersFromApi = _client.List<CostBearerResponse>(new Endpoint(_config.Url, "costbearer")).Result.ToList();

            if (!costBearersFromApi.Any())
            {
                return NoChanges();
            }

            // On resync, all imported profit centres are deleted only once the API has listed
            // some, and are replaced by them; a failed or empty fetch leaves them as they are.
            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            foreach (var costBearer in costBearersFromApi)
            {
                _service.Import(new ImportCostBearerModel(costBearer, _config));
            }

            return CompletedWithChanges();
        }
    }
}
