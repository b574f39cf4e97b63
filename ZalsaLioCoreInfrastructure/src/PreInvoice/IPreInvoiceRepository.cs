namespace ZalsaLio.Core.Infrastructure.PreInvoice
{
    /// <summary>
    /// Defines the methods of the PreInvoiceRepository class
    /// </summary>
    public interface IPreInvoiceRepository
    {
        /// <summary>
        /// Update the document number of the pre invoice
        /// </summary>
        /// <param name="preInvoiceUpdateDocumentNo"></param>
        void UpdateDocumentNo(IPreInvoiceUpdateDocumentNo preInvoiceUpdateDocumentNo);

        /// <summary>
        /// Sets the export error of the pre invoice
        /// </summary>
        /// <param name="id"></param>
        /// <param name="message"></param>
        void SetExportError(int id, string message);

    }
}
