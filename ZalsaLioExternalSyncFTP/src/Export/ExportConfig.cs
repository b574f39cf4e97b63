/*
 * Reads export settings out of the generic numbered parameters of a sync configuration, and each
 * property reads the stored value again on every access. Parameter3 is both the host URL and the
 * source of the protocol. Parameter2 names the remote folder.
 */
namespace ZalsaLio.ExternalSync.FTP.Export
{
    using Core.SharedKernel.ExternalSync;
    using Core.Types.__ExternalSync;

    public class ExportConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ExportConfig(ExternalSyncConfig syncConfig)
            : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string? FromFolder => _syncConfig.Parameter1;

        public string? ToFolder => _syncConfig.Parameter2;

        public string? Host => _syncConfig.Parameter3;

        public string? Username => _syncConfig.Parameter4;

        public string? Password => _syncConfig.Parameter5;

        public string? Predicate => _syncConfig.Parameter6;

        public FileTransferType FileTransferType => _syncConfig.Parameter3.GetFileTransferType();

        /// <summary>
        /// Any value other than "1", including null, selects Delete, so an exported local file is
        /// either moved or deleted.
        /// </summary>
        public FilePostProcessAction PostProcessAction => SetFilePostProcessAction(_syncConfig.Parameter9);

        public string? FilePostProcessPath => _syncConfig.Parameter10;

        public string FromUrl => !string.IsNullOrEmpty(_syncConfig.Parameter2)
            ? _syncConfig.Parameter3 + "/" + _syncConfig.Parameter2
            : _syncConfig.Parameter3 ?? string.Empty;

        private static FilePostProcessAction SetFilePostProcessAction(string? parameter9)
        {
            return parameter9 switch
            {
                "1" => FilePostProcessAction.Move,
                _ => FilePostProcessAction.Delete
            };
        }
    }
}
