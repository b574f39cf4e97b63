/*
 * Request for one invoice's XML, carrying only its integer id.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDto
{
    public interface IInvoiceXmlDto
    {
        int Id { get; }
    }
}
