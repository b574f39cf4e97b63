/*
 * Adapts one fetched dimension record to the profit-centre import model. It passes code, name,
 * inactive flag and Guid through, and takes the company id from the configuration.
 */
using System;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CostCenters;

internal class ImportCostCentersModel : IImportedProfitCenterModel
{
    private readonly Dimension _dimension;
    private readonly ImportCostCentersConfig _config;

    public ImportCostCentersModel(Dimension dimension , ImportCostCentersConfig config)
    {
        _dimension = dimension;
        _config = config;
    }

    /// <summary>
    /// Reading this throws when the configuration has no company.
    /// </summary>
    public int? Company => _config.CompanyId;

    public string Code => _dimension.Code;

    public string Name => _dimension.Name;

    public bool? Inactive => _dimension.Inactive;

    public Guid? Guid => _dimension.Guid;

    /// <summary>
    /// Always 0 for imported items.
    /// </summary>
    public int? NoDelete => 0;
}
