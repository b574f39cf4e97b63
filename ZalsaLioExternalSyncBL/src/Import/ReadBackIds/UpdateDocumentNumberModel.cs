/*
 * Holds a pre invoice id and the document number to set on it; the constructor takes the document
 * number first.
 */
using ZalsaLio.Core.Services.PreInvoice;

namespace ZalsaLio.ExternalSync.BL.Import.ReadBackIds
{
    public class UpdateDocumentNumberModel : IUpdateDocumentNumberModel
    {
        public UpdateDocumentNumberModel(int id, int writeBackId)
        {
            InvoiceId = writeBackId;
            DocumentNumber = id;
        }

        public int InvoiceId { get; }
        public int DocumentNumber { get; }
    }
}
