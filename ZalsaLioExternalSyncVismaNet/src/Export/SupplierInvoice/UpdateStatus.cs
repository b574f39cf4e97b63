/*
 * An immutable pair of supplier invoice id and new status given to UpdateStatus, built by the
 * factory's SetError after an export error.
 */
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class UpdateStatus : IUpdateStatusModel
    {
        public UpdateStatus(int supplierInvoiceId, SupplierInvoiceStatus status)
        {
            SupplierInvoiceId = supplierInvoiceId;
            Status = status;
        }

        public int SupplierInvoiceId { get; }
        public SupplierInvoiceStatus Status { get; }
    }
}
