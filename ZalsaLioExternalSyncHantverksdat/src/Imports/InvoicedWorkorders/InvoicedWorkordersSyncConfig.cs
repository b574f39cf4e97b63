/*
 * Reads the invoiced-work-order sync settings from the generic ExternalSyncConfig parameter slots.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.InvoicedWorkorders
{
    public class InvoicedWorkordersSyncConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;
        public InvoicedWorkordersSyncConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string UserName { get => _syncConfig.Parameter1; }

        public string Password { get => _syncConfig.Parameter2; }
        public string AuthUrl { get => _syncConfig.Parameter3; }
        public string BaseUrl { get => _syncConfig.Parameter5; }
        /// <summary>
        /// A missing company becomes 0.
        /// </summary>
        public int Company { get => _syncConfig.Company.GetValueOrDefault(); }

        /// <summary>
        /// A Parameter6 of "12" gives 12. Empty, null or non-numeric text gives null, which skips
        /// the subdivision switch.
        /// </summary>
        public int? SubdivisionId => int.TryParse(_syncConfig.Parameter6, out var subdivisionId) ? subdivisionId : (int?)null;




    }
}
