using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL.Import.Suppliers;


public class ImportSuppliersIntegration : BaseExternalSync
{
    private readonly ImportSuppliersConfig _config;
    private readonly IBjornLundenApiClient _client;
    private readonly IImportedSupplierService _importService;

    public ImportSuppliersIntegration(ImportSuppliersConfig config, IBjornLundenApiClient client, IImportedSupplierService importService)
    {
        _config = config;
        _client = client;
        _importService = importService;
    }

    public override IExternalSyncResult Run()
    {
        // The whole supplier list is fetched in one call, without paging or a date filter.
        var suppliers = _client.List<SupplierResponse>(new Endpoint(_config.Url, "supplier")).Result.ToList();

        // An empty list reports NoChanges, and a resync keeps the company's suppliers.
        if (!suppliers.Any())
        {
            return NoChanges();
        }

        // Resync deletes the company's suppliers once the API has listed some, so this run's list
        // replaces them.
        if (_config.Resync)
            _importService.DeleteAll(_config.CompanyId);

        foreach (var supplier in suppliers)
        {
            _importService.Import(new ImportSupplierModel(supplier, _config));
        }

        return CompletedWithChanges();
    }
}
