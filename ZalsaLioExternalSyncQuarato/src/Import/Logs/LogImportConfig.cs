/*
 * Reads a log import job's settings from ExternalSyncConfig: the same five parameters as the
 * export job, plus the sync key that says which log id to fetch from. A set Resync flag makes
 * every lookup return null, which drops the stored key.
 */
using System;
using System.Collections.Generic;

using Newtonsoft.Json;

using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;

namespace ZalsaLio.ExternalSync.Quarato.Import.Logs
{
    public class LogImportConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public LogImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public Uri QuaraToApiUrl => new Uri(_syncConfig.Parameter1);

        public string QuaraToUsername => _syncConfig.Parameter2;

        public string QuaraToPassword => _syncConfig.Parameter3;

        public string ValbeTraUrl => _syncConfig.Parameter4;

        public string ValbeTraKey => _syncConfig.Parameter5;

        public int? FetchFromId => GetFetchFromId();

        private int? GetFetchFromId()
        {
            if (Resync || string.IsNullOrEmpty(_syncConfig.SyncKey))
            {
                return null;
            }

            return _syncConfig.SyncKey.ToNullableInt();
        }

        /// <summary>
        /// The cabinet's own highest log id from a stored key that holds one per cabinet as JSON
        /// ({"idcab":id}); a key that is one number counts for every cabinet.
        /// </summary>
        public int? FetchFromIdOf(string idcab)
        {
            // A null key, or any key not starting with "{", falls back to the single-number path.
            if (Resync || _syncConfig.SyncKey?.StartsWith("{") != true)
            {
                return FetchFromId;
            }

            // A cabinet missing from the JSON gets null: key {"A":135} gives 135 for A and null
            // for a new cabinet B. JSON that does not parse as a string-to-number map throws.
            return JsonConvert.DeserializeObject<Dictionary<string, int?>>(_syncConfig.SyncKey).TryGetValue(idcab, out var id) ? id : null;
        }
    }
}
