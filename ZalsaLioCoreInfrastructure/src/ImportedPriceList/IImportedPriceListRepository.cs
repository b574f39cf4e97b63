/*
 * Imports price lists, with ImportIfMissing reporting a bool, and deletes a company's lists.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedPriceList
{
    public interface IImportedPriceListRepository
    {
        void Import(IImportedPriceListDto dto);
        bool ImportIfMissing(IImportedPriceListDto dto);
        void DeleteAll(int companyId);
    }
}
