namespace ZalsaLio.ExternalSync.FTP.Export
{
    using Core.SharedKernel.ExternalSync;
    using Core.Types.__ExternalSync;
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
            return externalSyncConfig.ResourceType == 416;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            return new ExportSync(new ExportConfig(syncConfig), _logger);
        }
    }
}
