/*
 * Forwards imported price lists to IImportedPriceListRepository, wrapping each model in a new
 * ImportedPriceListDto. Import returns nothing, while ImportIfMissing hands back the repository's
 * bool unchanged.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedPriceList;
using ZalsaLio.Core.Services.ImportedPriceList;

namespace ZalsaLio.Services.ImportedPriceList
{
    public class ImportedPriceListService : IImportedPriceListService
    {
        private readonly IImportedPriceListRepository _repository;

        public ImportedPriceListService(IImportedPriceListRepository repository)
        {
            _repository = repository;
        }

        public void Import(IImportedPriceListModel model)
        {
            _repository.Import(new ImportedPriceListDto(model));
        }

        /// <summary>
        /// Deciding whether the list is missing, and what the returned bool means, is left entirely
        /// to the repository.
        /// </summary>
        public bool ImportIfMissing(IImportedPriceListModel model)
        {
            return _repository.ImportIfMissing(new ImportedPriceListDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _repository.DeleteAll(companyId);
        }
    }
}
