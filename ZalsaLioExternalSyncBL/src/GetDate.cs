/*
 * Chooses where fetching starts: one year before the last sync when not resyncing and a sync time
 * is recorded, otherwise the fixed fallback below.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BL
{
    public class GetDate
    {
        public static DateTime? GetFetchFrom(bool resync, ExternalSyncConfig externalSyncConfig)
        {
            if (!resync)
            {
                // A null Sync compares false here and falls through to the fallback.
                if (externalSyncConfig.Sync > DateTime.MinValue)
                {
                    return externalSyncConfig.Sync?.AddYears(-1);
                }
            }

            return new DateTime(2000, 1, 1);
        }
    }
}
