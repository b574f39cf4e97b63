/*
 * Immutable request that pairs a local supplier invoice id with the document number the export
 * derived from the created voucher.
 */
using ZalsaLio.Core.Services.SupplierInvoice;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
{
    public class UpdateDocumentNumber : IUpdateDocumentNumberModel
    {
        public UpdateDocumentNumber(int supplierInvoiceId, int documentNumber)
        {
            SupplierInvoiceId = supplierInvoiceId;
            DocumentNumber = documentNumber;
        }

        public int SupplierInvoiceId { get; }
        public int DocumentNumber { get; }
    }
}
