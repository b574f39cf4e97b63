/*
 * Adapts a document number update model to the repository DTO, forwarding the invoice id and the
 * new number from the wrapped model each time they are read.
 */
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;

namespace ZalsaLio.Services.SupplierInvoice
{
    public class UpdateDocumentNumberDto : IUpdateDocumentNumberDto
    {
        private readonly IUpdateDocumentNumberModel _model;

        public UpdateDocumentNumberDto(IUpdateDocumentNumberModel model)
        {
            this._model = model;
        }

        public int SupplierInvoiceId { get => this._model.SupplierInvoiceId; }

        public int DocumentNumber { get => this._model.DocumentNumber; }
    }
}
