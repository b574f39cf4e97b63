/*
 * Exposes the generic sync configuration as typed settings for the price-list import. The four
 * untyped parameters become URLs and client credentials.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PricesPro;

public class ImportPricesConfig
{
    private readonly ExternalSyncConfig _config;

    /// <summary>
    /// Throws NullReferenceException on each read while Company is null, so the error appears where
    /// the value is first used.
    /// </summary>
    public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
    public string BaseUrl => _config.Parameter1;
    public string ClientId => _config.Parameter2;
    public string ClientSecret => _config.Parameter3;
    public string IdentityBaseUrl => _config.Parameter4;
    //Resync (2) overrides timestamp
    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
    public DateTime? FetchFrom => Resync ? null : _config.Sync;

    public ImportPricesConfig(ExternalSyncConfig config)
    {
        _config = config;
    }
}
