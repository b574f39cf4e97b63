namespace ZalsaLio.Core.Infrastructure.ImportedPrice
{
    public interface IImportedPriceRepository
    {
        bool Import(IImportedPriceDto dto);
        void DeleteAll(int companyId);
        
        /// <summary>
        /// Delete the prices that have an ending date already passed
        /// </summary>
        void DeleteAllWithExpiredEndingDate(int companyId);

        /// <summary>
        /// params array: pass one or more price list names. No company id is taken.
        /// </summary>
        void DeleteByPriceListName(params string[] priceLists);
    }
}
