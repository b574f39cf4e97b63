/*
 * Both methods take the same model of nullable company, nullable document number and invoice
 * bytes; Import returns nothing and Exists returns a bool.
 */
namespace ZalsaLio.Core.Services.ImportedInvoiceFile;

public interface IImportedInvoiceFileModel
{
    int? CompanyId { get; }
    int? DocumentNumber { get; }
    byte[] Invoice { get; }
}

public interface IImportedInvoiceFileService
{
    void Import(IImportedInvoiceFileModel importedInvoiceFileModel);
    bool Exists(IImportedInvoiceFileModel importedInvoiceFileModel);
}
