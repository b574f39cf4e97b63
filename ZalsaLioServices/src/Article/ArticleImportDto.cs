/*
 * Adapts an article-import model to the DTO interface that the article repository consumes. Every
 * property is a getter that returns the same-named member of the wrapped model unchanged, with no
 * conversion, defaulting or validation. Null values such as a missing Price or CompanyId therefore
 * pass through as null. MelroroArticleService builds a new instance for each of its model-based
 * import calls.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.Services.Article;

namespace ZalsaLio.Services.Article
{
    public class ArticleImportDto : IArticleImportDto
    {
        /// <summary>
        /// The model is held by reference, so values are read at the moment a property is accessed.
        /// Edits made to the model after construction show up in the DTO.
        /// </summary>
        private readonly IImportMelroroArticleModel _model;

        public string UnitName
        {
            get
            {
                return _model.UnitName;
            }
        }

        public decimal? Price
        {
            get
            {
                return _model.Price;
            }
        }

        public decimal? PriceBuy
        {
            get
            {
                return _model.PriceBuy;
            }
        }

        public string Name
        {
            get
            {
                return _model.Name;
            }
        }

        public string ArticleNo
        {
            get
            {
                return _model.ArticleNo;
            }
        }

        public int? CompanyId
        {
            get
            {
                return _model.CompanyId;
            }
        }

        public decimal? VatPercent
        {
            get
            {
                return _model.VatPercent;
            }
        }

        /// <summary>
        /// The account properties are strings passed through verbatim, including null or empty
        /// values.
        /// </summary>
        public string SalesAccount
        {
            get
            {
                return _model.SalesAccount;
            }
        }

        public string ConstructionAccount
        {
            get
            {
                return _model.ConstructionAccount;
            }
        }

        public string EuAccount
        {
            get
            {
                return _model.EuAccount;
            }
        }

        public string EuVatAccount
        {
            get
            {
                return _model.EuVatAccount;
            }
        }

        public string ExportAccount
        {
            get
            {
                return _model.ExportAccount;
            }
        }

        public string PurchaseAccount
        {
            get
            {
                return _model.PurchaseAccount;
            }
        }

        public string StockAccount
        {
            get
            {
                return _model.StockAccount;
            }
        }

        /// <summary>
        /// HouseWork and HouseWorkType stay nullable integers and are passed through without range
        /// checks.
        /// </summary>
        public int? HouseWork
        {
            get
            {
                return _model.HouseWork;
            }
        }

        public int? HouseWorkType
        {
            get
            {
                return _model.HouseWorkType;
            }
        }

        public int? SupplierNo
        {
            get
            {
                return _model.SupplierNo;
            }
        }

        public string Badge
        {
            get
            {
                return _model.Badge;
            }
        }

        public int? ArticleCategory
        {
            get
            {
                return _model.ArticleCategory;
            }
        }

        public int? Deleted
        {
            get
            {
                return _model.Deleted;
            }
        }

        /// <summary>
        /// The model is not null-checked here. A null model only fails, with a
        /// NullReferenceException, when a property is first read.
        /// </summary>
        public ArticleImportDto(IImportMelroroArticleModel model)
        {
            _model = model;
        }
    }
}
