/*
 * Discount import operations over one repository. Import wraps the model in ImportedDiscountDto
 * and returns the repository's flag, and two delete calls clear a company's discounts.
 */
using ZalsaLio.Core.Infrastructure.ImportedDiscount;
using ZalsaLio.Core.Services.ImportedDiscount;

namespace ZalsaLio.Services.ImportedDiscount
{
    public class ImportedDiscountService : IImportedDiscountService
    {
        private readonly IImportedDiscountRepository _importedDiscountRepository;

        public ImportedDiscountService(IImportedDiscountRepository importedDiscountRepository)
        {
            _importedDiscountRepository = importedDiscountRepository;
        }

        public void DeleteAll(int companyId)
        {
            _importedDiscountRepository.DeleteAll(companyId);
        }

        /// <summary>
        /// Uses a repository call separate from DeleteAll and supplies no date of its own, so the
        /// cutoff for an expired end date is chosen by the repository.
        /// </summary>
        public void DeleteAllWithExpiredEndingDate(int companyId)
        {
            _importedDiscountRepository.DeleteAllWithExpiredEndingDate(companyId);
        }

        public bool Import(IImportedDiscountModel model)
        {
            return _importedDiscountRepository.Import(new ImportedDiscountDto(model));
        }
    }
}
