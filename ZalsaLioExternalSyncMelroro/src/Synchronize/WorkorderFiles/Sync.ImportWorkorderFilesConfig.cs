/*
 * Exposes workorder file sync settings from numbered slots of the stored config. External
 * credentials are in slots 1 to 3, internal ones in slots 9 to 11, the system name in slot 4, and
 * two exclusion lists in slots 7 and 8. Each property reads its slot when accessed.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderFiles
{
    public class ImportWorkorderFilesConfig : BaseExternalSyncConfig, IImportWorkorderFilesConfig
    {
        private readonly ExternalSyncConfig _syncConfig;
        public string ExternalApi => _syncConfig.Parameter1;
        public string ExternalUsername => _syncConfig.Parameter2;
        public string ExternalPassword => _syncConfig.Parameter3;
        /// <summary>
        /// Unlike the other configs, no default replaces an empty name.
        /// </summary>
        public string ExternalMelroroSystemName => _syncConfig.Parameter4;
        /// <summary>
        /// Null is treated as empty. Lines are split on Environment.NewLine and blanks dropped, so
        /// "a", NewLine, NewLine, "b" gives a and b.
        /// </summary>
        public IEnumerable<string> ExcludeExternalFilePatterns => Regex.Split(_syncConfig.Parameter7 ?? string.Empty, Environment.NewLine).Where(x => !string.IsNullOrEmpty(x));
        public IEnumerable<string> ExcludeInternalFilePatterns => Regex.Split(_syncConfig.Parameter8 ?? string.Empty, Environment.NewLine).Where(x => !string.IsNullOrEmpty(x));

        public string InternalApi => _syncConfig.Parameter9;
        public string InternalUsername => _syncConfig.Parameter10;
        public string InternalPassword => _syncConfig.Parameter11;

        public ImportWorkorderFilesConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }
    }
}
