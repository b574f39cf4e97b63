/*
 * Reads the price list import's settings from the stored sync config, which also goes to the
 * authentication base. Properties are computed on each read, so CompanyId and Url throw
 * NullReferenceException only when read while Company or Parameter1 is null.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.PriceLists;

public class ImportPriceListsConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportPriceListsConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
    }

    public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");

    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;

    public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);

    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
}
