/*
 * Synchronous repository contract over the BlInfoApiWrapper DTOs. Each method takes one request
 * item and returns its matching response item, with Put-typed updates for projects and customers
 * and Post-typed calls for the rest.
 */
using BlInfoApiWrapper.Dto;

namespace ZalsaLio.ExternalSync.BL
{
    public interface IBLRepository
    {
        PutProjectResponseItem UpdateProject(PutProjectRequestItem project);
        PostProjectResponseItem PostProject(PostProjectRequestItem project);
        PutCustomerResponseItem UpdateCustomer(PutCustomerRequestItem customer);
        PostCustomerResponseItem PostCustomer(PostCustomerRequestItem customer); 
        PostSupplierResponseItem PostSupplier(PostSupplierRequestItem supplier);
        PostOrderResponseItem PostOrder(PostOrderRequestItem order);
        PostJournalResponseItem PostJournal(PostJournalRequestItem journal);
        PostSupplierInvoiceResponseItem PostSupplierInvoice(PostSupplierInvoiceRequestItem supplierInvoice);
        /// <summary>
        /// Takes the raw document bytes, with a name and a file name as separate arguments.
        /// </summary>
        PostDocumentResponseItem PostDocument(byte[] document, string name, string fileName);
    }
}
