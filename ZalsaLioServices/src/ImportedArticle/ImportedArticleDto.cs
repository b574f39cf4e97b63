/*
 * Adapts an imported article model to the repository DTO. Every property reads the wrapped model
 * at access time with no conversion, so values and nullability, including the account codes and
 * house-work fields, are exactly the model's.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedArticle;
using ZalsaLio.Core.Services.ImportedArticle;

namespace ZalsaLio.Services.ImportedArticle
{
    public class ImportedArticleDto : IImportedArticleDto
    {
        private readonly IImportedArticleModel _model;

        public string No => _model.No;

        public int? CompanyId => _model.CompanyId;

        /// <summary>
        /// A non-nullable decimal, unlike most fields here, so a price value is always present when
        /// the repository reads it.
        /// </summary>
        public decimal PriceBuy => _model.PriceBuy;

        public string Name => _model.Name;

        public int? NoDelete => _model.NoDelete;

        public Guid? GuidId => _model.GuidId;

        public decimal? VatPercent => _model.VatPercent;

        public string SalesAccount => _model.SalesAccount;

        public string ConstructionAccount => _model.ConstructionAccount;

        public string EuAccount => _model.EuAccount;

        public string EuVatAccount => _model.EuVatAccount;

        public string ExportAccount => _model.ExportAccount;

        public string PurchaseAccount => _model.PurchaseAccount;

        public string StockAccount => _model.StockAccount;

        public int? HouseWork => _model.HouseWork;

        public int? HouseWorkType => _model.HouseWorkType;

        public ImportedArticleDto(IImportedArticleModel model)
        {
            _model = model;
        }
    }
}
