/*
 * Hooks the voucher import into the sync framework. AppliesTo matches configs with the voucher
 * import resource type. Create wraps the config in ImportVouchersConfig, builds an API client over
 * it and returns an ImportVouchersIntegration that shares the injected voucher service and project
 * segments parser.
 */
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Vouchers;

public class ImportVouchersFactory : IExternalSyncFactory
{
    private readonly IImportedVoucherService _service;
    private readonly IProjectSegmentsParser _parser;

    public ImportVouchersFactory(IImportedVoucherService service, IProjectSegmentsParser parser)
    {
        _service = service;
        _parser = parser;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBjornLundenVouchers;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportVouchersConfig(syncConfig);
        var client = new BjornLundenApiClient(config);
        return new ImportVouchersIntegration(config, client, _service, _parser);
    }
}
