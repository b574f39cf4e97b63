/*
 * Connects the Peppol SFTP export to the external sync framework. It claims configs whose resource
 * type is the Peppol FTP export and builds a sync from a fresh config and the shared logger.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.MetaSetting;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.PeppolFTP.Export;

public class PeppolFtpExportSyncFactory : IExternalSyncFactory
{
    private readonly ILogger<PeppolFtpExportSync> _logger;
    private readonly IMetaSettingRepository _metaSettingRepository;

    public PeppolFtpExportSyncFactory(ILogger<PeppolFtpExportSync> logger, IMetaSettingRepository metaSettingRepository)
    {
        _logger = logger;
        _metaSettingRepository = metaSettingRepository;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncResourceType.EXPORT_PEPPOL_FTP;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        // Settings are read on every Create, so edited meta settings apply to the next sync, and a
        // missing setting throws here rather than inside Run.
        return new PeppolFtpExportSync(new PeppolFtpExportConfig(syncConfig, _metaSettingRepository), _logger);
    }
}
