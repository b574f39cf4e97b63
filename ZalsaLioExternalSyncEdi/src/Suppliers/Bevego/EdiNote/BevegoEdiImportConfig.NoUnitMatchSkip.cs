/*
 * Maps a Bevego EDI sync's parameters onto the settings the shared EDI import reads. Parameter1 is
 * the customer number, Parameter2 the folder and Parameter3 the supplier number; the sync Id is
 * passed through and SkipArticleUnitMatch is always false.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Bevego.EdiNote;

public class BevegoEdiImportConfig : BaseExternalSyncConfig, IEdiImportConfig
{
    private readonly ExternalSyncConfig _syncConfig;

    public BevegoEdiImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
    {
        _syncConfig = syncConfig;
    }

    public string Folder => _syncConfig.Parameter2;
    public int? SupplierNumber => _syncConfig.Parameter3.ToNullableInt();
    public string CustomerNumber => _syncConfig.Parameter1;
    public bool SkipArticleUnitMatch => false;
    public int SyncId => _syncConfig.Id;
}
