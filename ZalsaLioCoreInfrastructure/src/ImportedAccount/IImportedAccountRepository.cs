/*
 * Imports accounts one at a time, or deletes all accounts of a company.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedAccount
{
    public interface IImportedAccountRepository
    {
        void Import(IImportedAccountDto dto);
        void DeleteAll(int companyId);
    }
}
