using ZalsaLio.Core.Infrastructure.ExternalSync;

namespace ZalsaLio.Core.Services.ExternalSyncConfig;

/// <summary>
/// The sync loop's view of external_sync_config: the same surface as the repository, which
/// implements it.
/// </summary>
public interface IExternalSyncConfigService : IExternalSyncConfigRepository
{
}
