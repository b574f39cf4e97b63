/*
 * An invoice file as raw bytes for a company and document number.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedInvoiceFile
{
    public interface IImportInvoiceFileDto
    {
        int? Company { get; }
        int? DocumentNo { get; }
        byte[] Invoice { get; }
    }
}
