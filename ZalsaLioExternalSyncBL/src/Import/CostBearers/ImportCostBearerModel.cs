/*
 * Maps one cost bearer from the API onto the imported profit centre model, so cost bearers are
 * stored as profit centres, with the company taken from the sync config.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.CostBearers
{
    public class ImportCostBearerModel : IImportedProfitCenterModel
    {
        private readonly CostBearerResponse _costBearer;
        private readonly ImportCostBearersConfig _config;

        public ImportCostBearerModel(CostBearerResponse costBearer, ImportCostBearersConfig config)
        {
            _costBearer = costBearer;
            _config = config;
        }

        public int? Company => _config.CompanyId;
        public string Code => _costBearer.Id;
        public string Name => _costBearer.Name;
        /// <summary>
        /// A cost bearer that is closed in the API becomes inactive here.
        /// </summary>
        public bool? Inactive => _costBearer.Closed;
        public System.Guid? Guid => null;
        public int? NoDelete => null;
    }
}
