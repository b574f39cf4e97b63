/*
 * Builds the invoiced-work-order sync for configs of the matching resource type. Create
 * authenticates when the sync is built, not when it runs, so a cached token from
 * HantverksdataAuthApi may be reused. When a subdivision is configured, it switches context with
 * the token just obtained, and the resulting user's Token feeds the API client. Authentication has
 * to come first because ChangeSubdivision needs its Token and User.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Hantverksdata.Constants;
using ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.InvoicedWorkorders
{
    public class InvoicedWorkordersSyncFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        public InvoicedWorkordersSyncFactory(IWorkorderService workorderService)
        {
            _workorderService = workorderService;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportHantverksdataInvoicedWorkorders;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new InvoicedWorkordersSyncConfig(syncConfig);

            var authApi = new HantverksdataAuthApi(config.AuthUrl);

            var hantverksdataUser = authApi.Authenticate(config.UserName, config.Password);

            if (config.SubdivisionId != null)
            {
                hantverksdataUser = authApi.ChangeSubdivision(hantverksdataUser, config.SubdivisionId.Value);
            }

            return new InvoicedWorkordersSync(
                new HantverksdataApiClient(config.BaseUrl, hantverksdataUser.Token),
                _workorderService,
                config);
        }
    }


}
