/*
 * Forwards imported invoice files to IImportedInvoiceFileRepository, wrapping each model in a
 * fresh ImportInvoiceFileDto so the repository sees Company and DocumentNo in place of the model's
 * CompanyId and DocumentNumber.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedInvoiceFile;
using ZalsaLio.Core.Services.ImportedInvoiceFile;

namespace ZalsaLio.Services.ImportedInvoiceFile
{
    public class ImportInvoiceFileService : IImportedInvoiceFileService
    {
        private readonly IImportedInvoiceFileRepository _importedInvoiceFileRepository;

        public ImportInvoiceFileService(IImportedInvoiceFileRepository importedInvoiceFileRepository)
        {
            _importedInvoiceFileRepository = importedInvoiceFileRepository;
        }

        public void Import(IImportedInvoiceFileModel importedInvoiceFileModel)
        {
            _importedInvoiceFileRepository.Import(new ImportInvoiceFileDto(importedInvoiceFileModel));
        }

        /// <summary>
        /// Builds its own DTO rather than reusing one from Import, so Exists can be called before,
        /// after or without an Import.
        /// </summary>
        public bool Exists(IImportedInvoiceFileModel importedInvoiceFileModel)
        {
            return _importedInvoiceFileRepository.Exists(new ImportInvoiceFileDto(importedInvoiceFileModel));
        }
    }
}
