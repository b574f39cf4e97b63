/*
 * XML fetch result, delivered as raw bytes rather than a string.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDtoResult
{
    public interface IInvoiceXmlDtoResult
    {
        byte[] Xml { get; }
    }
}
