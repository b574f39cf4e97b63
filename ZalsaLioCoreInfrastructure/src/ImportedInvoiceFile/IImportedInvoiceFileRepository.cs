/*
 * Imports an invoice file or checks whether one exists, both from the same input shape.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedInvoiceFile
{
    public interface IImportedInvoiceFileRepository
    {
        IImportInvoiceFileDtoResult Import(IImportInvoiceFileDto dto);
        bool Exists(IImportInvoiceFileDto dto);
    }
}
