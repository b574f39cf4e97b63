/*
 * Reads a Quarato export job's settings out of the generic ExternalSyncConfig: Parameter1 to
 * Parameter3 give the Quarato API URL and login, and Parameter4 and Parameter5 give the ValbeTra
 * base URL and API key.
 */
using System;

using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;

namespace ZalsaLio.ExternalSync.Quarato.Export.Configuration
{
    public class CabinetExportConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public CabinetExportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        /// <summary>
        /// A new Uri is parsed on every read, so a malformed or null Parameter1 throws here.
        /// </summary>
        public Uri QuaraToApiUrl => new Uri(_syncConfig.Parameter1);

        public string QuaraToUsername => _syncConfig.Parameter2;

        public string QuaraToPassword => _syncConfig.Parameter3;

        public string ValbeTraUrl => _syncConfig.Parameter4;

        public string ValbeTraKey => _syncConfig.Parameter5;
    }
}
