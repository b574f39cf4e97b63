/*
 * Imports the company's Visma price lists, keeping only those whose ChangedUtc is later than the
 * last sync time. It reports a change when at least one list was imported, and a resync deletes
 * the stored lists first.
 */
using System;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PriceListsPro;

public class ImportPriceLists : BaseExternalSync
{
    private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
    private readonly IImportedPriceListService _importedPriceListService;
    private readonly ImportPriceListsConfig _config;

    public ImportPriceLists(IVismaEEkonomiRepository vismaEEkonomiRepository,
        IImportedPriceListService importedPriceListService, ImportPriceListsConfig config)
    {
        _vismaEEkonomiRepository = vismaEEkonomiRepository;
        _importedPriceListService = importedPriceListService;
        _config = config;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _importedPriceListService.DeleteAll(_config.CompanyId);
        }

        // The filter runs lazily during the loop, after any DeleteAll. When resyncing, FetchFrom
        // is null and GetValueOrDefault gives DateTime.MinValue, so every list with a parsable
        // later ChangedUtc passes. DateTime.Parse throws on text it cannot parse, and that
        // exception leaves Run.
        var priceLists = _vismaEEkonomiRepository.GetPriceLists()
            .Where(x => DateTime.Parse(x.ChangedUtc) > _config.FetchFrom.GetValueOrDefault().ToUniversalTime());

        var changed = false;
        foreach (var priceList in priceLists)
        {
            _importedPriceListService.Import(new ImportPriceListsModel(priceList, _config));
            changed = true;
        }

        // With no list newer than the sync time, the run completes without changes.
        return Completed(changed);
    }
}
