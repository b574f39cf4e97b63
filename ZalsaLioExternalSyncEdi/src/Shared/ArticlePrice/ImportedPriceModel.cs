/*
 * One article's price row in the supplier's price list. PriceList carries the same number that Run
 * passed to ImportedPriceListModel, which links the row to that list.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    public class ImportedPriceModel : IImportedPriceModel
    {
        private readonly IExternalSyncConfig _config;
        private readonly EdiArticle _article;

        public int? Company => _config.CompanyId;

        /// <summary>
        /// Uses the raw article number from the file, without ArticleNoPrefix, unlike the article
        /// model.
        /// </summary>
        public string No => _article.ArticleNo;

        public decimal? Price => _article.Price;

        public string PriceList { get; }

        public int? NoDelete => 1;

        /// <summary>
        /// Guid, Start and End are always null, so no identifier or validity period is sent.
        /// </summary>
        public Guid? Guid => default;

        public DateTime? Start => default;

        public DateTime? End => default;

        public ImportedPriceModel(IExternalSyncConfig config, EdiArticle article, string priceList)
        {
            _config = config;
            _article = article;

            PriceList = priceList;
        }
    }
}
