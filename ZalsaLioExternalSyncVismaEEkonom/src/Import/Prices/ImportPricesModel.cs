/*
 * Adapts one fetched article into the row shape the price service imports. Company comes from the
 * config and the remaining unmapped fields are null.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Prices;

public class ImportPricesModel : IImportedPriceModel
{
    private readonly Article _article;
    private readonly ImportPricesConfig _config;

    public ImportPricesModel(Article article, ImportPricesConfig config)
    {
        _article = article;
        _config = config;
    }

    public int? Company => _config.CompanyId;
    public string No => _article.Number;
    public decimal? Price => _article.NetPrice ?? 0; //Price 0 if not set
    /// <summary>
    /// Every article lands in price list "1"; this model offers no other list.
    /// </summary>
    public string PriceList => "1";

    public int? NoDelete => null;
    public Guid? Guid => null;
    public DateTime? Start => null;
    public DateTime? End => null;

}
