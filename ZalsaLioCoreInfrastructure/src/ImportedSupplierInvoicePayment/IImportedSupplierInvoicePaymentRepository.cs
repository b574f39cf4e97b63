namespace ZalsaLio.Core.Infrastructure.ImportedSupplierInvoicePayment
{
    /// <summary>
    /// Defines the properties and methods of the IImportedSupplierInvoicePaymentRepository.
    /// </summary>
    public interface IImportedSupplierInvoicePaymentRepository
    {
        /// <summary>
        /// Imports an ImportedSupplier
        /// </summary>
        /// <param name="dto"></param>
        void Import(IImportedSupplierInvoicePaymentDto dto);

        /// <summary>
        /// Delete the ImportedSupplierInvoicePayment based on the company Id
        /// </summary>
        /// <param name="companyId"></param>
        void DeleteAll(int companyId);
    }
}
