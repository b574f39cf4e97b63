/*
 * Exposes the cost-centre import settings from the sync configuration. The company id, the base
 * URL from Parameter1 and the dimension code from Parameter5 each throw NullReferenceException
 * when null. Resync and FetchFrom are derived anew on each read.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CostCenters;

public class ImportCostCentersConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportCostCentersConfig(ExternalSyncConfig config)
        : base(config)
    {
        _config = config;
    }

    public int CompanyId =>
        _config.Company
        ?? throw new NullReferenceException(
            "Company is null"
        );

    /// <summary>
    /// True only when Status equals the Resync enum value.
    /// </summary>
    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;

    public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);

    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");

    public string Dimension =>
        _config.Parameter5 ?? throw new NullReferenceException("Parameter5 is null");
}
