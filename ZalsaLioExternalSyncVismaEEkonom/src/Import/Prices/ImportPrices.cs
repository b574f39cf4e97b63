/*
 * Runs one article-price import job. On resync it first clears the company's stored imported
 * prices. It then fetches articles from the API and passes each one, wrapped in an
 * ImportPricesModel, to the price service. ImportPricesFactory builds the job with its own API
 * repository and config.
 */
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Prices;

/// <summary>
/// Imports a list of articles from Visma EEkonomi and imports the prices into Melroro
/// </summary>
public class ImportPrices : BaseExternalSync
{
    private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
    private readonly IImportedPriceService _importedPriceService;
    private readonly ImportPricesConfig _config;

    public ImportPrices(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedPriceService importedPriceService, ImportPricesConfig config)
    {
        _vismaEEkonomiRepository = vismaEEkonomiRepository;
        _importedPriceService = importedPriceService;
        _config = config;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            // This runs before the fetch. On resync FetchFrom is null instead of the last sync
            // time.
            _importedPriceService.DeleteAll(_config.CompanyId);
        }

        var importedNewPrice = false;
        var articles = _vismaEEkonomiRepository.GetArticles(_config.FetchFrom);

        foreach (Article article in articles)
        {
            _importedPriceService.Import(new ImportPricesModel(article, _config));
            // Set as soon as one article is handed to the service, whatever the service does with
            // it. An empty fetch leaves it false.
            importedNewPrice = true;
        }

        return Completed(importedNewPrice);
    }
}
