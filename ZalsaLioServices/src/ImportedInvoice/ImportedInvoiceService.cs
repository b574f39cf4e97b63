/*
 * Thin service over IImportedInvoiceRepository. Import wraps the incoming model in an
 * ImportedInvoiceDto, so the repository receives the Truncate-applied string values. DeleteAll,
 * FileExists and SaveFile forward their company id, document number and bytes unchanged.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedInvoice;
using ZalsaLio.Core.Services.ImportedInvoice;

namespace ZalsaLio.Services.ImportedInvoice
{
    public class ImportedInvoiceService : IImportedInvoiceService
    {
        private readonly IImportedInvoiceRepository _importedInvoiceRepository;

        public ImportedInvoiceService(IImportedInvoiceRepository importedInvoiceRepository)
        {
            _importedInvoiceRepository = importedInvoiceRepository;
        }

        public void Import(IImportedInvoiceModel model)
        {
            _importedInvoiceRepository.Import(new ImportedInvoiceDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _importedInvoiceRepository.DeleteAll(companyId);
        }

        public bool FileExists(int companyId, int documentNo)
        {
            return _importedInvoiceRepository.FileExists(companyId, documentNo);
        }

        /// <summary>
        /// The byte array is handed on as the same reference; this method neither copies nor checks
        /// it.
        /// </summary>
        public void SaveFile(int companyId, int documentNo, byte[] bytes)
        {
            _importedInvoiceRepository.SaveFile(companyId, documentNo, bytes);
        }
    }
}
