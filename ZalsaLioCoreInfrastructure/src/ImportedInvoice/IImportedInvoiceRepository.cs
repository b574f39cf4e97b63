/*
 * Imports invoices and deletes a company's invoices. It also checks for or saves a file's bytes by
 * company and document number.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedInvoice
{
    public interface IImportedInvoiceRepository
    {
        void Import(IImportedInvoiceDto dto);

        void DeleteAll(int companyId);

        bool FileExists(int companyId, int documentNo);
        void SaveFile(int companyId, int documentNo, byte[] bytes);
    }
}
