/*
 * Wraps an attachment record fetched from the repository so the service can return it as a
 * response. Invoice number, supplier name, file name and the raw byte content are read through
 * from the record whenever they are accessed.
 */
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;

namespace ZalsaLio.Services.SupplierInvoice
{
    public class SupplierInvoiceAttachmentModelResult : ISupplierInvoiceAttachmentModelResponse
    {
        private readonly ISupplierInvoiceAttachmentDtoResult _attachment;

        public SupplierInvoiceAttachmentModelResult(ISupplierInvoiceAttachmentDtoResult attachment)
        {
            this._attachment = attachment;
        }

        public string InvoiceNumber { get => this._attachment.InvoiceNumber; }

        public string SupplierName { get => this._attachment.SupplierName; }

        public string FileName { get => this._attachment.FileName; }

        public byte[] Blob { get => this._attachment.Blob; }
    }
}
