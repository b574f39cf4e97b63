/*
 * Gives the price import the company id, the resync flag and the fetch-from date from an external
 * sync config, passing a fixed start date set in the constructor to FetchFrom as its fallback.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Prices;

public class ImportPricesConfig : AuthenticationConfiguration
{
    public int CompanyId => _config.Company();
    public bool Resync => _config.IsResync();
    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);

    private readonly ExternalSyncConfig _config;
    private readonly DateTime _hardCodedStartDateForImport;

    public ImportPricesConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
    }
}
