/*
 * Imports payments one at a time and deletes all payments of a company.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedInvoicePayment
{
    public interface IImportedInvoicePaymentRepository
    {
        void Import(IImportedInvoicePaymentDto dto);

        void DeleteAll(int companyId);
    }
}
