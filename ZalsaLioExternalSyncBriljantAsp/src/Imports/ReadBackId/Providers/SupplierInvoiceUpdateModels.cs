/*
 * Two immutable models keyed by supplier invoice id: one carries a document number and the other a
 * SupplierInvoiceStatus. Both take every value through the constructor and expose get-only
 * properties, so an instance cannot change after it is created.
 */
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Providers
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

    public class UpdateStatusModel :  IUpdateStatusModel
    {
        public UpdateStatusModel(int supplierInvoiceId, SupplierInvoiceStatus status)
        {
            SupplierInvoiceId = supplierInvoiceId;
            Status = status;
        }
        public int SupplierInvoiceId { get; }
        public SupplierInvoiceStatus Status { get; }
    }
}
