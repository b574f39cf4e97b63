/*
 * Currency import operations over one repository. Import wraps the model in ImportedCurrencyDto
 * and returns the repository's flag, and DeleteAll clears a company's currencies. The class is
 * internal, so only its own assembly can refer to it by type.
 */
using ZalsaLio.Core.Infrastructure.ImportedCurrency;
using ZalsaLio.Core.Services.ImportedCurrency;

namespace ZalsaLio.Services.ImportedCurrency
{
    internal class ImportedCurrencyService : IImportedCurrencyService
    {
        private readonly IImportedCurrencyRepository _importedCurrencyRepository;

        public ImportedCurrencyService(IImportedCurrencyRepository importedCurrencyRepository)
        {
            _importedCurrencyRepository = importedCurrencyRepository;
        }


        public bool Import(IImportedCurrencyModel model)
        {
            return _importedCurrencyRepository.Import(new ImportedCurrencyDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _importedCurrencyRepository.DeleteAll(companyId);
        }
    }
}
