using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BusinessCentral
{
    public static class DateTimeHandler
    {
        /// <summary>
        /// A resync or a first run fetches everything (DateTime.MinValue gives no date filter);
        /// otherwise the fetch starts at the last sync.
        /// </summary>
        public static DateTime SetFetchFrom(ExternalSyncConfig config) => config.Resync ? DateTime.MinValue : config.Sync ?? DateTime.MinValue;
    }
}
