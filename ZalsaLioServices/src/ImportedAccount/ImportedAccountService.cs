/*
 * Imports accounts one model at a time by wrapping each in ImportedAccountDto for the repository,
 * and clears a company's accounts through DeleteAll. Neither method returns a result.
 */
using ZalsaLio.Core.Infrastructure.ImportedAccount;
using ZalsaLio.Core.Services.ImportedAccount;

namespace ZalsaLio.Services.ImportedAccount
{
    public class ImportedAccountService : IImportedAccountService
    {
        private readonly IImportedAccountRepository _repository;

        public ImportedAccountService(IImportedAccountRepository repository)
        {
            _repository = repository;
        }

        public void Import(IImportedAccountModel model)
        {
            _repository.Import(new ImportedAccountDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _repository.DeleteAll(companyId);
        }
    }
}
