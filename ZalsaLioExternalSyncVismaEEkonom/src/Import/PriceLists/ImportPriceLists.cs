/*
 * Writes one fixed price list for the company without reading anything from Visma. When a resync
 * is requested, all stored price lists are deleted first.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PriceLists;

public class ImportPriceLists : BaseExternalSync
{
    private readonly IImportedPriceListService _importedPriceListService;
    private readonly ImportPriceListsConfig _config;

    public ImportPriceLists(IImportedPriceListService importedPriceListService, ImportPriceListsConfig config)
    {
        _importedPriceListService = importedPriceListService;
        _config = config;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _importedPriceListService.DeleteAll(_config.CompanyId);
        }

        _importedPriceListService.Import(new ImportPriceListsModel(_config));
        // Reports changes on every run, because the fixed list is imported each time.
        return CompletedWithChanges();
    }
}
