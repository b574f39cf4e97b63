/*
 * Thin front for IImportedPriceRepository: Import wraps each model in an ImportedPriceDto, and the
 * three delete methods forward their arguments unchanged.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPrice;

namespace ZalsaLio.Services.ImportedPrice
{
    public class ImportedPriceService : IImportedPriceService
    {
        private readonly IImportedPriceRepository _importedPriceRepository;

        public ImportedPriceService(IImportedPriceRepository importedPriceRepository)
        {
            _importedPriceRepository = importedPriceRepository;
        }

        public void Import(IImportedPriceModel model)
        {
            _importedPriceRepository.Import(new ImportedPriceDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _importedPriceRepository.DeleteAll(companyId);
        }

        /// <summary>
        /// Because of params, callers can pass names one by one or as an array, and a call with no
        /// names passes an empty array. Unlike the other deletes, this one takes no company id.
        /// </summary>
        public void DeleteByPriceListName(params string[] priceLists)
        {
            _importedPriceRepository.DeleteByPriceListName(priceLists);
        }

        public void DeleteAllWithExpiredEndingDate(int companyId)
        {
            _importedPriceRepository.DeleteAllWithExpiredEndingDate(companyId);
        }
    }
}
