/*
 * Carries the invoice ID that GetInvoiceFile places in the PDF request path.
 */
namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDto
{
    public class InvoiceFileDto: IInvoiceFileDto
    {
        public int Id { get; }

        public InvoiceFileDto(int id)
        {
            Id = id;
        }
    }
}
