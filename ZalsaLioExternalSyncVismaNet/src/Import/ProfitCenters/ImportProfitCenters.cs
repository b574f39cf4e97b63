/*
 * Imports profit centres as the values of one subaccount segment, selected by the configured
 * segment id and limited to changes since the fetch-from date. On resync, the company's imported
 * profit centres are deleted before the fetch.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ProfitCenters;

public class ImportProfitCenters : BaseExternalSync
{
    private readonly ImportProfitCentersConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IImportedProfitCenterService _service;

    public ImportProfitCenters(ImportProfitCentersConfig config, IVismaNetApiClient client, IImportedProfitCenterService service)
    {
        _config  = config;
        _client  = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var endpoint     = new Endpoint(_config.Url, "v1/dimension/subaccount") { LastModified = _config.FetchFrom, SegmentId = _config.ProfitCenterSegmentId };
        // The null-conditional sends both a null response and a response without SubAccount to
        // NoChanges, while an empty SubAccount collection falls through to Completed(false).
        var profitCenter = _client.Get<SpecificSubAccount>(endpoint).Result?.SubAccount;
        if (profitCenter is null)
        {
            return NoChanges();
        }

        var hasChanges = false;
        foreach (var pc in profitCenter)
        {
            _service.Import(new ImportProfitCentersModel(_config, pc));
            hasChanges = true;
        }

        return Completed(hasChanges);
    }
}
