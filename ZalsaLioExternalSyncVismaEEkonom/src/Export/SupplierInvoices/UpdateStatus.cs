/*
 * Immutable request that pairs a local supplier invoice id with a new status; the export uses it
 * to mark a failed invoice.
 */
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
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
