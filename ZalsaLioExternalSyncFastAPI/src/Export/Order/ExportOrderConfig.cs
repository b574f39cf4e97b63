/*
 * Maps generic sync parameters to order-export settings: Parameter1 to 3 give FastAPI's base URI
 * and credentials, and Parameter9 the system name, which falls back to "fastapi_order" when null
 * or empty.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.FastAPI.Export.Order;

public class ExportOrderConfig : BaseExternalSyncConfig
{
    private readonly ExternalSyncConfig _syncConfig;

    public Uri FastApiBaseUri => new Uri(_syncConfig.Parameter1);
    public string FastApiUsername => _syncConfig.Parameter2;
    public string FastApiPassword => _syncConfig.Parameter3;
    
    public string SystemName => string.IsNullOrEmpty(_syncConfig.Parameter9) ? "fastapi_order" : _syncConfig.Parameter9;

    public ExportOrderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
    {
        _syncConfig = syncConfig;
    }
}
