/*
 * Adapts a status update model to the repository DTO, forwarding the invoice id and the
 * SupplierInvoiceStatus value unchanged. SupplierInvoiceService.UpdateStatus builds one per call.
 */
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.SupplierInvoice
{
    public class UpdateStatusDto : IUpdateStatusDto
    {
        private readonly IUpdateStatusModel _update;

        public UpdateStatusDto(IUpdateStatusModel update)
        {
            this._update = update;
        }

        public int SupplierInvoiceId { get => this._update.SupplierInvoiceId; }

        public SupplierInvoiceStatus Status { get => this._update.Status; }
    }
}
