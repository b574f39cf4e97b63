/*
 * Immutable pair linking an invoice id to the document number read back for it; the preInvoiceId
 * argument becomes InvoiceId.
 */
using ZalsaLio.Core.Services.PreInvoice;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Providers
{
    public class ImportReadBackModel : IUpdateDocumentNumberModel
    {
        public ImportReadBackModel(int preInvoiceId, int documentNumber)
        {
            InvoiceId = preInvoiceId;
            DocumentNumber = documentNumber;
        }
        public int InvoiceId { get; }
        public int DocumentNumber { get; }
    }
}
