/*
 * Adapts an imported discount model to the repository DTO. Each property reads the wrapped model
 * at access time with no conversion.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedDiscount;
using ZalsaLio.Core.Services.ImportedDiscount;

namespace ZalsaLio.Services.ImportedDiscount
{
    public class ImportedDiscountDto : IImportedDiscountDto
    {
        private readonly IImportedDiscountModel _model;

        public ImportedDiscountDto(IImportedDiscountModel model)
        {
            _model = model;
        }

        public int? Company => _model.Company;
        public string ArticleNumber => _model.ArticleNumber;
        public string CustomerNumber => _model.CustomerNumber;
        public decimal Price => _model.Price;
        public decimal Discount => _model.Discount;
        public decimal Coverage => _model.Coverage;
        public int? NoDelete => _model.NoDelete;
        public Guid? GuidId => _model.GuidId;

        public string PriceList => _model.PriceList;

        /// <summary>
        /// Start and End are nullable and passed through unchecked, so an open-ended or reversed
        /// date range reaches the repository as given.
        /// </summary>
        public DateTime? Start => _model.Start;

        public DateTime? End => _model.End;
    }
}
