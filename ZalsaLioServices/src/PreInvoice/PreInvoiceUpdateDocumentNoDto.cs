/*
 * Adapts an update model to the repository's document-number interface. Both properties read the
 * wrapped model on each access, so later changes to the model show through.
 */
using ZalsaLio.Core.Infrastructure.PreInvoice;
using ZalsaLio.Core.Services.PreInvoice;

namespace ZalsaLio.Services.PreInvoice
{
    public class PreInvoiceUpdateDocumentNoDto : IPreInvoiceUpdateDocumentNo
    {
        private readonly IUpdateDocumentNumberModel _model;

        public PreInvoiceUpdateDocumentNoDto(IUpdateDocumentNumberModel model)
        {
            _model = model;
        }

        public int PreInvoiceId => _model.InvoiceId;
        public int DocumentNo => _model.DocumentNumber;

    }
}
