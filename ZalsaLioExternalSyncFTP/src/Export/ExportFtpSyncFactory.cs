/*
 * Lets the sync framework pick the FTP/SFTP export handler for configs of the ExportFtpSftp
 * resource type. It builds a new configured sync for each config, and every sync shares the
 * injected logger.
 */
namespace ZalsaLio.ExternalSync.FTP.Export
{
    using Core.SharedKernel.ExternalSync;
    using Core.Types.__ExternalSync;
    using Core.Types.Enums;
    using Microsoft.Extensions.Logging;

    public class ExportFtpSyncFactory : IExternalSyncFactory
    {
        private readonly ILogger<ExportSync> _logger;

        public ExportFtpSyncFactory(ILogger<ExportSync> logger)
        {
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Compares the stored integer resource type with the enum's numeric value.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportFtpSftp;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            return new ExportSync(new ExportConfig(syncConfig), _logger);
        }
    }
}
