/*
 * Reads import settings from the numbered parameters of a sync configuration, and each property is
 * evaluated on every access. Parameter1 is the remote source folder, Parameter2 the local target
 * folder, and Parameter3 the host URL whose prefix picks the protocol.
 */
namespace ZalsaLio.ExternalSync.FTP.Import
{
    using Core.SharedKernel.ExternalSync;
    using Core.Types.__ExternalSync;

    public class ImportConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportConfig(ExternalSyncConfig syncConfig)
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

        public FilePostProcessAction PostProcessAction => SetFilePostProcessAction(_syncConfig.Parameter9);

        public string? FilePostProcessPath => _syncConfig.Parameter10;

        public string FromUrl => _syncConfig.Parameter3 + "/" + _syncConfig.Parameter1;

        /// <summary>
        /// "1" moves the remote file and "2" deletes it. Any other value, including null, leaves it
        /// in place.
        /// </summary>
        private static FilePostProcessAction SetFilePostProcessAction(string? parameter9)
        {
            return parameter9 switch
            {
                "1" => FilePostProcessAction.Move,
                "2" => FilePostProcessAction.Delete,
                _ => FilePostProcessAction.None
            };
        }
    }
}
