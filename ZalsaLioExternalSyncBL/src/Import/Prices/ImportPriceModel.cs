/*
 * Describes the price of one article in one price list for the price import service. The
 * integration builds one instance for each pairing of article and price list. The article id
 * becomes the item number and the price list number names the list. The price is looked up on
 * every read through the price list's GetArticlePrice.
 */
using System;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

#pragma warning disable IDE1006 // Naming Styles
namespace ZalsaLio.ExternalSync.BL.Import.Prices
{
    public class ImportPriceModel : IImportedPriceModel
    {
        private readonly ArticleResponse _article;
        private readonly PriceList _priceList;
        private readonly ImportPricesConfig _config;

        public ImportPriceModel(ArticleResponse article, PriceList priceList, ImportPricesConfig config)
        {
            _article = article;
            _priceList = priceList;
            _config = config;
        }

        public int? Company
        {
            get { return _config.CompanyId; }
        }

        public string No
        {
            get { return _article.Id; }
        }

        public decimal? Price
        {
            get { return _priceList.GetArticlePrice(_article); }
        }

        public string PriceList
        {
            get { return _priceList.No; }
        }

        public int? NoDelete => null;
        public Guid? Guid => null;
        public DateTime? Start => null;
        public DateTime? End => null;
    }
}
#pragma warning restore IDE1006 // Naming Styles
