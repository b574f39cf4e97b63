namespace ZalsaLio.Core.Infrastructure.ImportedDiscount
{
    public interface IImportedDiscountRepository
    {
        /// <summary>
        /// Import returns a bool; both deletes are scoped to a single company id.
        /// </summary>
        bool Import(IImportedDiscountDto importCustomerDto);
        void DeleteAll(int companyId);
        
        /// <summary>
        /// Delete the discounts that have an ending date already passed
        /// </summary>
        void DeleteAllWithExpiredEndingDate(int companyId);
    }
}
