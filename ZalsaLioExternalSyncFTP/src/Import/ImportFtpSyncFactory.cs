/*
 * Lets the sync framework pick the FTP/SFTP import handler for configs of the ImportFtpSftp
 * resource type. It builds a new configured sync for each config, and every sync shares the
 * injected logger.
 */
namespace ZalsaLio.ExternalSync.FTP.Import
{
    using Core.SharedKernel.ExternalSync;
    using Core.Types.__ExternalSync;
    using Core.Types.Enums;
    using Microsoft.Extensions.Logging;

    public class ImportFtpSyncFactory : IExternalSyncFactory
    {
        private readonly ILogger<ImportSync> _logger;

        public ImportFtpSyncFactory(ILogger<ImportSync> logger)
        {
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Compares the stored integer resource type with the enum's numeric value.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportFtpSftp;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            return new ImportSync(new ImportConfig(syncConfig), _logger);
        }
    }
}
