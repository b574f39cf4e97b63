/*
 * Wraps an imported price model as IImportedPriceDto, forwarding every value, the Start and End
 * window included, unchanged on each read.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPrice;

namespace ZalsaLio.Services.ImportedPrice
{
    public class ImportedPriceDto : IImportedPriceDto
    {
        /// <summary>
        /// The only field; every property reads through it.
        /// </summary>
        private readonly IImportedPriceModel _model;

        public string No
        {
            get { return _model.No; }
        }

        public int? Company
        {
            get { return _model.Company; }
        }

        public string PriceList
        {
            get { return _model.PriceList; }
        }

        public decimal? Price
        {
            get { return _model.Price; }
        }

        public int? NoDelete
        {
            get { return _model.NoDelete; }
        }

        public Guid? Guid
        {
            get { return _model.Guid; }
        }

        /// <summary>
        /// Start and End stay nullable; a null from the model is passed on as null, not as
        /// DateTime.MinValue or MaxValue.
        /// </summary>
        public DateTime? Start
        {
            get { return _model.Start; }
        }

        public DateTime? End
        {
            get { return _model.End; }
        }

        public ImportedPriceDto(IImportedPriceModel model)
        {
            _model = model;
        }
    }
}
