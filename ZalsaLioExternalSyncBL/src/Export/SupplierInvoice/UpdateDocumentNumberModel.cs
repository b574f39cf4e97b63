/*
 * Immutable pair of a supplier invoice id and a document number for IUpdateDocumentNumberModel.
 * The constructor argument consecutiveNumber is stored as DocumentNumber.
 */
using ZalsaLio.Core.Services.SupplierInvoice;

namespace ZalsaLio.ExternalSync.BL.Export.SupplierInvoice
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
