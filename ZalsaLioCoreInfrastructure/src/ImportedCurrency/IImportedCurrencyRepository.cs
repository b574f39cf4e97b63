/*
 * Imports currencies one at a time and deletes all currencies of a company.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedCurrency
{
    public interface IImportedCurrencyRepository
    {
        bool Import(IImportedCurrencyDto importCustomerDto);
        void DeleteAll(int companyId);
    }
}
