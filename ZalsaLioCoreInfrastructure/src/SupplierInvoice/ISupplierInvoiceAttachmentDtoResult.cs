/*
 * Returns an attachment's supplier name, invoice number, file name and raw bytes in Blob.
 */
namespace ZalsaLio.Core.Infrastructure.SupplierInvoice;

public interface ISupplierInvoiceAttachmentDtoResult
{
    string SupplierName { get; }
    string InvoiceNumber { get; }
    string FileName { get; }
    byte[] Blob { get; }
}
