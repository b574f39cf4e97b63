using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BusinessCentral
{
    public static class DateTimeHandler
    {
        /// <summary>
        /// A resync or a first run (no sync time: the config reader gives DateTime.MinValue for a NULL time_sync)
        /// fetches everything from the earliest time SQL Server's datetime holds, which leaves room for the
        /// imports that look a day further back; otherwise the fetch starts at the last sync.
        /// </summary>
        public static DateTime SetFetchFrom(ExternalSyncConfig config) => config.Resync || (config.Sync ?? DateTime.MinValue) == DateTime.MinValue
            ? System.Data.SqlTypes.SqlDateTime.MinValue.Value : config.Sync.Value;
    }
}
