/*
 * Adapts a sync configuration for the Pro price list import: endpoints and client credentials come
 * from Parameter1 to Parameter4. The status selects a resync, which also clears the fetch start
 * time.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PriceListsPro;

public class ImportPriceListsConfig
{
    private readonly ExternalSyncConfig _config;

    public int CompanyId
    {
        get
        {
            // Accessing CompanyId without a company throws NullReferenceException, so a config
            // must carry one.
            _ = _config.Company ?? throw new NullReferenceException("Company is null");
            return _config.Company.GetValueOrDefault();
        }
    }

    public string? BaseUrl => _config.Parameter1;
    public string? ClientId => _config.Parameter2;
    public string? ClientSecret => _config.Parameter3;
    public string? IdentityBaseUrl => _config.Parameter4;
    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
    /// <summary>
    /// null on resync; otherwise it is the last sync moment, which the runner compares with
    /// ChangedUtc.
    /// </summary>
    public DateTime? FetchFrom => Resync ? null : _config.Sync;

    public ImportPriceListsConfig(ExternalSyncConfig config)
    {
        _config = config;
    }
}
