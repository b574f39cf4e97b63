/*
 * Carries the supplier invoice id and the numeric Visma.net invoice number passed to
 * UpdateDocumentNumber when the created invoice is written back.
 */
using ZalsaLio.Core.Services.SupplierInvoice;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class UpdateDocumentNumberModel : IUpdateDocumentNumberModel
    {
        public UpdateDocumentNumberModel(int supplierInvoiceId, int consecutiveNumber)
        {
            SupplierInvoiceId = supplierInvoiceId;
            DocumentNumber = consecutiveNumber;
        }

        public int SupplierInvoiceId { get; }
        public int DocumentNumber { get; }
    }
}
