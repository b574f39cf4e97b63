/*
 * Maps one subaccount segment value to the imported profit centre model. The value becomes the
 * code and its description the name, and Inactive is the negation of Active. Guid and NoDelete are
 * never assigned and stay null.
 */
using System;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ProfitCenters;

internal class ImportProfitCentersModel : IImportedProfitCenterModel
{
    public int? Company => _config.CompanyId;
    public string Code => _profitCenter.Value;
    public string Name => _profitCenter.Description;
    public bool? Inactive => !_profitCenter.Active;
    public Guid? Guid { get; }
    public int? NoDelete { get; }

    private readonly ImportProfitCentersConfig _config;
    private readonly SpecificSubAccountSegment _profitCenter;

    public ImportProfitCentersModel(ImportProfitCentersConfig config, SpecificSubAccountSegment profitCenter)
    {
        _config = config;
        _profitCenter = profitCenter;
    }
}
