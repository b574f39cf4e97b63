/*
 * Adapts one article fetched from Visma eEkonomi, together with the account coding fetched for it,
 * to the importer's article contract. Every property is computed from the wrapped objects each
 * time it is read. Conversion errors therefore surface when the importer reads a property, not
 * when the model is built.
 */
using System;
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;
using HelperMethods = ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common.HelperMethods;
using Article = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Article;
using ArticleAccountCoding = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.ArticleAccountCoding;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Articles
{
    internal class ImportArticleModel : IImportedArticleModel
    {
        private readonly Article _article;
        private readonly ArticleAccountCoding _articleAccountCoding;
        private readonly ImportArticlesConfig _config;

        public ImportArticleModel(Article article, ArticleAccountCoding articleAccountCoding, ImportArticlesConfig config)
        {
            _article = article;
            _articleAccountCoding = articleAccountCoding;
            _config = config;
        }

        public int? CompanyId => _config.CompanyId;

        public string No => _article.Number;

        /// <summary>
        /// A missing purchase price is imported as 0 rather than left empty.
        /// </summary>
        public decimal PriceBuy => _article.PurchasePrice ?? 0;

        public string Name => _article.Name;

        public int? NoDelete => null;

        /// <summary>
        /// Guid.Parse throws if the article id is null or not a GUID, and it does so at the moment
        /// the importer reads this property.
        /// </summary>
        public Guid? GuidId => Guid.Parse(_article.Id);

        /// <summary>
        /// Scales the coding's rate by 100, so a rate of 0.25 becomes 25.
        /// </summary>
        public decimal? VatPercent => _articleAccountCoding.VatRatePercent * 100;
        public string SalesAccount => _articleAccountCoding.DomesticSalesSubjectToVatAccountNumber.ToString();
        public string ConstructionAccount => _articleAccountCoding.DomesticSalesSubjectToReversedConstructionVatAccountNumber.ToString();
        public string EuAccount => _articleAccountCoding.ForeignSalesVatExemptWithinEuAccountNumber.ToString();
        public string EuVatAccount => _articleAccountCoding.ForeignSalesSubjectToVatWithinEuAccountNumber.ToString();
        public string ExportAccount => _articleAccountCoding.ForeignSalesVatExemptOutsideEuAccountNumber.ToString();
        public string PurchaseAccount => null;
        public string StockAccount => null;

        /// <summary>
        /// A null house-work type counts as 0, so the flag is 1 only for a nonzero raw value. A
        /// type that the translation maps to null still sets this flag to 1 when its raw value is
        /// nonzero.
        /// </summary>
        public int? HouseWork => _article.HouseWorkType.GetValueOrDefault() == 0 ? 0 : 1;
        /// <summary>
        /// The raw number is cast to the Visma enum before translation, and a null is cast as 0.
        /// </summary>
        public int? HouseWorkType => (int?)HelperMethods.TranslateHouseWorkType((VismaHouseWorkType)_article.HouseWorkType.GetValueOrDefault());
    }
}
