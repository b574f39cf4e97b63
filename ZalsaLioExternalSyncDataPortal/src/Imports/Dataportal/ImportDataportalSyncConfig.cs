/*
 * Exposes a generic ExternalSyncConfig's numbered parameters as named dataportal import settings.
 * Every property rereads the wrapped config on each access.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.Dataportal
{
    public class ImportDataportalSyncConfig : BaseExternalSyncConfig, IImportDataportalSyncConfig
    {
        private readonly ExternalSyncConfig _config;

        public string Url => _config.Parameter8;
        public string FileNameWithoutExtension => _config.Parameter1;
        /// <summary>
        /// Splits on commas and trims each part, so "a, b" gives "a" and "b"; "a,,b" keeps an empty
        /// entry.
        /// </summary>
        public IEnumerable<string> MappingFields => _config.Parameter5.Split(',').ToList().Select(x => x.Trim());
        public string IdentityColumn => _config.Parameter4;
        public string IdentityColumnName => _config.Parameter9;
        public string IdentityValue => _config.Parameter10;

        public ImportDataportalSyncConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }

    }
}
