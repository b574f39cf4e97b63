/*
 * Contract for storing a document number against a write-back id.
 */
namespace ZalsaLio.Infrastructure.UpdatePreInvoice
{
    public interface IUpdatePreInvoiceRepository
    {
        void UpdateDocumentNo(int documentNo, int writeBackId);
    }
}
