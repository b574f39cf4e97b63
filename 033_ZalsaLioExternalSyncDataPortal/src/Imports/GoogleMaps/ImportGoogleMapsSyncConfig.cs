using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.DataPortal.Imports.GoogleMaps
{
    /// <summary>
    /// Maps numbered generic parameters to named settings. Each property reads the wrapped config
    /// on every access.
    /// </summary>
    public class ImportGoogleMapsSyncConfig : IImportGoogleMapsSyncConfig
    {
        private readonly ExternalSyncConfig _config;

        public string Url => _config.Parameter7;
        public string FileNameWithoutExtension => _config.Parameter1;
        public string FileExtension => _config.Parameter2;
        public string IdentityColumn => _config.Parameter4;

        public ImportGoogleMapsSyncConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}
