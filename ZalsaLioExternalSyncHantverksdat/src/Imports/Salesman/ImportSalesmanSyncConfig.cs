/*
 * Maps the generic parameter slots of an ExternalSyncConfig to named salesman-sync settings,
 * reading the underlying value on every access instead of caching it.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Salesman
{
    public class ImportSalesmanSyncConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportSalesmanSyncConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string UserName => _syncConfig.Parameter1;

        public string Password => _syncConfig.Parameter2;

        public string AuthUrl => _syncConfig.Parameter3;

        public string BaseUrl => _syncConfig.Parameter5;

        /// <summary>
        /// 0 is passed as the fallback value for the conversion.
        /// </summary>
        public int EntreCompanyId => StringToInt.ToInt(_syncConfig.Parameter6, 0);

        public IEnumerable<string> DefaultAccessGroups
        {
            get
            {
                // Parameter7 holds one group name per line, for example "A" and "B" on two lines
                // giving ["A", "B"]; a trailing newline adds an empty last entry, and a null or
                // empty value gives no groups.
                if (!string.IsNullOrEmpty(_syncConfig.Parameter7))
                {
                    return Regex.Split(_syncConfig.Parameter7, Environment.NewLine);
                }

                return Enumerable.Empty<string>();
            }
        }
        public bool RequireMelroroSystem => StringToBoolean.ToBoolean(_syncConfig.Parameter9);

        /// <summary>
        /// Null or empty disables the company number filter in ImportSalesmanSync.Run.
        /// </summary>
        public string CompanyNumber => _syncConfig.Parameter10;

    }
}
