namespace ZalsaLio.Core.Infrastructure.PreInvoice
{
    /// <summary>
    /// Defines the methods of the PreInvoiceUpdateDocumentNo class
    /// </summary>
    public interface IPreInvoiceUpdateDocumentNo
    {
        /// <summary>
        /// The id of the pre invoice
        /// </summary>
        int PreInvoiceId { get; }


        /// <summary>
        /// The document number of the pre invoice
        /// </summary>
        int DocumentNo { get; }
    }
}
