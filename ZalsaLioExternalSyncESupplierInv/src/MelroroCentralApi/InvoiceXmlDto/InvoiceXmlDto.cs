/*
 * Carries the invoice ID that GetInvoiceXml places in the XML request path.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDto
{
    public class InvoiceXmlDto: IInvoiceXmlDto
    {
        public InvoiceXmlDto(int id)
        {
            Id = id;
        }
        public int Id { get; }
    }
}
