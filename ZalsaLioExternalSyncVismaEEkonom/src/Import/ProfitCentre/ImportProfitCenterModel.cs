/*
 * Maps one profit-centre item from the API onto the imported profit-centre shape. It converts the
 * UTC creation time to local time and turns the active flag into an inactive flag.
 */
using System;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ProfitCentre;

public class ImportProfitCenterModel : IImportedProfitCenterModel
{
    private readonly ProfitCentreItem _item;
    private readonly ImportProfitCentreConfig _config;

    public ImportProfitCenterModel(ProfitCentreItem item, ImportProfitCentreConfig config)
    {
        _item = item;
        _config = config;
    }

    public int? Company => _config.CompanyId;
    public string Code => _item.ShortName;
    public string Name => _item.Name;
    public DateTime? Created => _item.CreatedUtc?.ToLocalTime();

    public DateTime? Modified => null;
    /// <summary>
    /// Inverts the flag but keeps unknown as unknown: true gives false, false gives true, and null
    /// stays null.
    /// </summary>
    public bool? Inactive => _item.IsActive.HasValue ? !_item.IsActive : null;
    /// <summary>
    /// Parsed on every read; throws if Id is null or not GUID text.
    /// </summary>
    public Guid? Guid => System.Guid.Parse(_item.Id);

    public int? NoDelete => null;
}
