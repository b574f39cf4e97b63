/*
 * Immutable pair of a supplier invoice id and a status for IUpdateStatusModel. The certified
 * parameter accepts any SupplierInvoiceStatus and is stored as Status.
 */
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export.SupplierInvoice
{
    public class UpdateStatusModel : IUpdateStatusModel
    {
        public UpdateStatusModel(int supplierInvoiceId, SupplierInvoiceStatus certified)
        {
            SupplierInvoiceId = supplierInvoiceId;
            Status = certified;
        }

        public int SupplierInvoiceId { get; }
        public SupplierInvoiceStatus Status { get; }
    }
}
