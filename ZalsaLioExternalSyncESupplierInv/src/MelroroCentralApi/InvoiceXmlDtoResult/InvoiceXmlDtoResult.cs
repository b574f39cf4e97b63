/*
 * Receives the XML bytes deserialized from the API's XML response.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDtoResult
{
    public class InvoiceXmlDtoResult : IInvoiceXmlDtoResult
    {
        public byte[] Xml { get; set; }
    }
}
