/*
 * Supplies the Google Maps import's URL, file name parts, identity settings and mapping fields by
 * reading fixed slots of a generic sync config, which is also handed to the base class.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.GoogleMaps
{
    /// <summary>
    /// Maps numbered generic parameters to named settings. Each property reads the wrapped config
    /// on every access.
    /// </summary>
    public class ImportGoogleMapsSyncConfig : BaseExternalSyncConfig, IImportGoogleMapsSyncConfig
    {
        private readonly ExternalSyncConfig _config;

        public string Url => _config.Parameter7;
        public string FileNameWithoutExtension => _config.Parameter1;
        public string FileExtension => _config.Parameter2;
        public string IdentityColumn => _config.Parameter4;
        /// <summary>
        /// Splits on commas and trims each part, so "a, b ,c" yields a, b and c; an empty parameter
        /// yields one empty string, and a null one throws when read.
        /// </summary>
        public IEnumerable<string> MappingFields => _config.Parameter5.Split(',').Select(x => x.Trim());
        public string IdentityColumnName => _config.Parameter9;
        public string IdentityValue => _config.Parameter10;

        public ImportGoogleMapsSyncConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
        }
    }
}
