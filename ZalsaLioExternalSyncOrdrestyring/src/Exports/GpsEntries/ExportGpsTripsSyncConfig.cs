/*
 * Url and Token come from Parameter1 and Parameter2 of the shared sync config, and the fetch start
 * follows the last recorded sync.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Ordrestyring.Exports.GpsEntries;

public class ExportGpsTripsSyncConfig : BaseExternalSyncConfig
{
    private readonly ExternalSyncConfig _syncConfig;

    public ExportGpsTripsSyncConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
    {
        _syncConfig = syncConfig;
    }

    public string Url => _syncConfig.Parameter1;

    public string Token => _syncConfig.Parameter2;

    public override DateTime FetchFrom => GetFetchFrom();

    /// <summary>
    /// A missing or MinValue Sync falls back to Created, and a missing Created falls back to
    /// MinValue, so the first run starts from creation.
    /// </summary>
    private DateTime GetFetchFrom()
    {
        return !_syncConfig.Sync.HasValue || _syncConfig.Sync.Value == DateTime.MinValue
            ? _syncConfig.Created.GetValueOrDefault(DateTime.MinValue)
            : _syncConfig.Sync.Value;
    }
}
