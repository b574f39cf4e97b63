/*
 * Reads the supplier import settings from a sync config. A missing company becomes int.MinValue,
 * and a ManualSync status marks a resync, which makes FetchFrom null instead of the config's Sync
 * time.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using System;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Suppliers;

public class ImportSuppliersConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportSuppliersConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
    }
    public int CompanyId => _config.Company ?? int.MinValue;
        
    public bool Resync => _config.Status == (int)ExternalSyncStatus.ManualSync;
    public DateTime? FetchFrom => Resync ? null : _config.Sync;
}
