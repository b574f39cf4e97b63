/*
 * Carries an invoice number, a supplier name, a file name and the file content as raw bytes, all
 * as plain settable properties.
 */
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.EntityFramework;
using System.Data.Entity;

namespace ZalsaLio.Infrastructure.SupplierInvoice
{
    public class SupplierInvoiceAttachmentDtoResult : ISupplierInvoiceAttachmentDtoResult
    {
        public string InvoiceNumber { get; set; }
        public string SupplierName { get; set; }
        public string FileName { get; set; }
        public byte[] Blob { get; set; }
    }
}
