namespace ZalsaLio.ExternalSync.VismaNet
{
    using ZalsaLio.Core.Types.__ExternalSync;
    using ZalsaLio.Core.Types.Enums;

    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.RegularExpressions;

    public static class ExternalSyncConfigExtensions
    {
        /// <summary>
        /// Throws when no company is set instead of falling back to a default id.
        /// </summary>
        public static int Company(this ExternalSyncConfig config) => config.Company ?? throw new NullReferenceException("Company is null");

        /// <summary>
        /// Status 2 marks a resync; a null status counts as a normal sync.
        /// </summary>
        public static bool IsResync(this ExternalSyncConfig config) => config.Status.HasValue && config.Status == (int)ExternalSyncStatus.Resync;

        /// <summary>
        /// Order matters: a resync always restarts at importStartDate, and a stored sync time
        /// earlier than importStartDate is raised to it.
        /// </summary>
        public static DateTime FetchFrom(this ExternalSyncConfig config, DateTime importStartDate)
        {
            var syncDateTime = config.Sync;

            if (config.IsResync())
            {
                return importStartDate; // if the previous sync was a resync, we will use the hard coded start date for import
            }

            // A null Sync compares false here and is handled by the fallback below.
            if (syncDateTime < importStartDate)
            {
                return importStartDate; // some accounts are coming from MELRORO2, the sync date will be less than the cut of date for import, so use the hard coded date for import
            }

            return syncDateTime.HasValue
                ? syncDateTime.Value
                : importStartDate;
        }

        /// <summary>
        /// int.Parse throws on a null or non-numeric parameter, here and for Parameter11.
        /// </summary>
        public static int ProjectNumberSegmentId(this ExternalSyncConfig config) => int.Parse(config.Parameter10);

        public static int ProfitCenterSegmentId(this ExternalSyncConfig config) => int.Parse(config.Parameter11);

        public static IEnumerable<string> ExcludedAccounts(this ExternalSyncConfig config)
        {
            var excludedAccounts = config.Parameter5;

            if (string.IsNullOrEmpty(excludedAccounts))
            {
                return Enumerable.Empty<string>();
            }

            // Empty entries from doubled or trailing commas are dropped, but whitespace is kept,
            // so "a, b" yields "a" and " b".
            return Regex.Split(excludedAccounts, ",").ToList().Where(x => !string.IsNullOrEmpty(x));
        }
    }
}
