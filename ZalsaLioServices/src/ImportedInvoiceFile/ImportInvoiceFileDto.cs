/*
 * Exposes an imported invoice file model as IImportInvoiceFileDto, renaming the model's CompanyId
 * to Company and DocumentNumber to DocumentNo.
 */
using ZalsaLio.Core.Infrastructure.ImportedInvoiceFile;
using ZalsaLio.Core.Services.ImportedInvoiceFile;

namespace ZalsaLio.Services.ImportedInvoiceFile
{
    public class ImportInvoiceFileDto : IImportInvoiceFileDto
    {
        private readonly IImportedInvoiceFileModel _model;
        public int? Company
        {
            get { return _model.CompanyId; }
        }

        public int? DocumentNo
        {
            get { return _model.DocumentNumber; }
        }

        /// <summary>
        /// Returns the array that the model's Invoice property yields; the DTO makes no copy of its
        /// own.
        /// </summary>
        public byte[] Invoice
        {
            get { return _model.Invoice; }
        }

        public ImportInvoiceFileDto(IImportedInvoiceFileModel model)
        {
            _model = model;
        }
    }
}
