/*
 * Maps one cost centre from the API onto the imported profit centre model, with the company taken
 * from the config.
 */
using System;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.ProfitCenters;

public class ImportProfitCenterModel : IImportedProfitCenterModel
{
    private readonly ImportProfitCentersConfig _config;
    private readonly ProfitCenterResponse _profitCenter;

    public ImportProfitCenterModel(ImportProfitCentersConfig config, ProfitCenterResponse profitCenter)
    {
        _config = config;
        _profitCenter = profitCenter;
    }

    public int? Company => _config.CompanyId;
    public string Code => _profitCenter.Id;
    public string Name => _profitCenter.Name;
    public DateTime? Created => default(DateTime?);
    public DateTime? Modified => default(DateTime?);
    /// <summary>
    /// The API's Closed flag is passed through as Inactive; creation, modification, guid and
    /// no-delete fields stay null.
    /// </summary>
    public bool? Inactive => _profitCenter.Closed;
    public Guid? Guid => default(Guid?);
    public int? NoDelete => default(int?);
}
