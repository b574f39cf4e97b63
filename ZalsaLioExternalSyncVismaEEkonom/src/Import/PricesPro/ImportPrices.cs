/*
 * Runs the per-price-list import. After an optional clear on resync, it fetches all articles and
 * all price entries and matches each price entry to its article by id. It imports one row per
 * price entry through the price service. Neither fetch passes FetchFrom, so each run reads the
 * full lists.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.PricesPro;

/// <summary>
/// Imports a list of prices from Visma EEkonomi and imports the prices into Melroro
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
            _importedPriceService.DeleteAll(_config.CompanyId);
        }

        var importedNewPrice = false;

        // ToList materializes the articles so the repeated FirstOrDefault lookups scan one
        // in-memory list.
        IEnumerable<Article> articles = _vismaEEkonomiRepository.GetArticles().ToList();
        IEnumerable<PricePro> prices = _vismaEEkonomiRepository.GetPrices();

        foreach (PricePro price in prices)
        {
            // Does a linear search for each price entry. An entry whose ArticleId matches no
            // article gets a null article, and its row then has a null No.
            Article article = articles.FirstOrDefault(x => x.Id == price.ArticleId);

            _importedPriceService.Import(new ImportPricesModel(_config, article, price));
            importedNewPrice = true;
        }

        return Completed(importedNewPrice);
    }
}
