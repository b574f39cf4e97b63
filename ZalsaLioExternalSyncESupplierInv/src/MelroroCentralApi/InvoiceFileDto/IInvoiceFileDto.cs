/*
 * Request for one invoice file, carrying only its integer id.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDto
{
    public interface IInvoiceFileDto
    {
        int Id { get; }
    }
}
