/*
 * Gives the profit centre import the company id, the resync flag, the fetch-from date and the
 * profit centre segment id from an external sync config. FetchFrom receives a fixed start date set
 * in the constructor as its fallback.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ProfitCenters;

public class ImportProfitCentersConfig : AuthenticationConfiguration
{
    public int CompanyId => _config.Company();
    public bool Resync => _config.IsResync();
    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);
    public int ProfitCenterSegmentId => _config.ProfitCenterSegmentId();

    private readonly ExternalSyncConfig _config;
    private readonly DateTime _hardCodedStartDateForImport;

    public ImportProfitCentersConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
    }
}
