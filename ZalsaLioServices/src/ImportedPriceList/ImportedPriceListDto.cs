/*
 * Presents an imported price list model as IImportedPriceListDto, reading each value from the
 * model on every access and passing it on unchanged.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedPriceList;
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.Services.ImportedPriceList
{
    public class ImportedPriceListDto : IImportedPriceListDto
    {
        private readonly IImportedPriceListModel _model;

        public string No
        {
            get { return _model.No; }
        }

        public int? Company
        {
            get { return _model.Company; }
        }

        public string Name
        {
            get { return _model.Name; }
        }

        public string Note
        {
            get { return _model.Note; }
        }

        public int? NoDelete
        {
            get { return _model.NoDelete; }
        }

        /// <summary>
        /// No null check is made; a null model fails on the first property read.
        /// </summary>
        public ImportedPriceListDto(IImportedPriceListModel model)
        {
            _model = model;
        }
    }
}
