/*
 * Receives the PDF bytes deserialized from the API's PDF response.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDtoResult
{
    public class InvoiceFileDtoResult : IInvoiceFileDtoResult
    {
        public byte[] Pdf { get; set; }
    }
}
