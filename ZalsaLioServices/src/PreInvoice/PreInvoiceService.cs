/*
 * Forwards pre-invoice updates to the repository. A document-number change is first wrapped in a
 * PreInvoiceUpdateDocumentNoDto. An export error is passed on with its id and message unchanged.
 */
using ZalsaLio.Core.Infrastructure.PreInvoice;
using ZalsaLio.Core.Services.PreInvoice;

namespace ZalsaLio.Services.PreInvoice
{
    public class PreInvoiceService : IPreInvoiceService
    {
        private readonly IPreInvoiceRepository _preInvoiceRepository;

        public PreInvoiceService(IPreInvoiceRepository preInvoiceRepository)
        {
            _preInvoiceRepository = preInvoiceRepository;
        }


        public void UpdateDocumentNumber(IUpdateDocumentNumberModel updateDocumentNumber)
        {
            _preInvoiceRepository.UpdateDocumentNo(new PreInvoiceUpdateDocumentNoDto(updateDocumentNumber));
        }

        public void SetExportError(int id, string message)
        {
            _preInvoiceRepository.SetExportError(id, message);
        }
    }
}
