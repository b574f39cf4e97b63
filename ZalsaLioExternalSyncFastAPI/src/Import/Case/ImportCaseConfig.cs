/*
 * Maps generic sync parameters to case-import settings: Parameter1 to 3 give FastAPI's base URI
 * and credentials, Parameter4 and 5 ValbeTra's base URL and key, Parameter6 an optional default
 * project, and Parameter9 the system name.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Case;

public class ImportCaseConfig : BaseExternalSyncConfig
{
    private readonly ExternalSyncConfig _syncConfig;

    public ImportCaseConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
    {
        _syncConfig = syncConfig;
    }
    
    /// <summary>
    /// A new Uri is parsed on every read, so an invalid parameter throws at the point of use.
    /// </summary>
    public Uri FastApiBaseUri => new Uri(_syncConfig.Parameter1);
    public string FastApiUsername => _syncConfig.Parameter2;
    public string FastApiPassword => _syncConfig.Parameter3;
    public Uri ValbeTraBaseUrl => new Uri(_syncConfig.Parameter4);
    public string ValbeTraKey => _syncConfig.Parameter5;
    public string? DefaultProject => _syncConfig.Parameter6;
    /// <summary>
    /// Null or empty Parameter9 falls back to "fastapi_case".
    /// </summary>
    public string SystemName => string.IsNullOrEmpty(_syncConfig.Parameter9) ? "fastapi_case" : _syncConfig.Parameter9;
}
