using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;

namespace ZalsaLio.ExternalSync.Next
{
    /// <summary>
    /// Settings of the Next syncs. Parameter1 is the API base URL without a trailing slash (paths start with "/"),
    /// Parameter2 the one-time API key, Parameter3 the Next database number, Parameter4 and 5 the integrator's client id
    /// and secret, Parameter6 turns on the GPS trip export. Parameter7 and 8 are SalesmanSyncConfig's access groups.
    /// Parameter9 turns on the additional work order import, Parameter10 lists the invoiced status codes, comma separated.
    /// </summary>
    public class NextSyncConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public NextSyncConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string Url => _syncConfig.Parameter1;
        public string Password => _syncConfig.Parameter2;
        public string DatabaseNumber => _syncConfig.Parameter3;
        public string ClientId => _syncConfig.Parameter4;
        public string ClientSecret => _syncConfig.Parameter5;
        public int Company => CompanyId;
        public bool ExportGpsTrips => _syncConfig.Parameter6.ToBoolean();
        public bool ImportAdditionalWorkorders => _syncConfig.Parameter9.ToBoolean();
        public IEnumerable<int> WorkorderInvoicedStatuses => (_syncConfig.Parameter10 ?? "").Split(',')
            .Select(x => int.TryParse(x, out var code) ? (int?)code : null).Where(x => x.HasValue).Select(x => x.Value).ToList();
    }
}
