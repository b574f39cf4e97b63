/*
 * File fetch result, where the PDF arrives as raw bytes.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDtoResult
{
    public interface IInvoiceFileDtoResult
    {
        byte[] Pdf { get; }
    }
}
