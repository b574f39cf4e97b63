/*
 * Derives cost-centre import settings from the stored sync config: the company id (int.MinValue
 * when none is set), a resync flag for status 2, and the fetch start date, which is null on
 * resync.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Import.ProfitCenters;

public class ImportProfitCentersConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportProfitCentersConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
    }
    
    public int CompanyId => _config.Company ?? int.MinValue;
    
    public bool Resync => _config.Status is 2;
    
    public DateTime? FetchFrom => Resync
        ? default(DateTime?)
        : _config.Sync;
}
