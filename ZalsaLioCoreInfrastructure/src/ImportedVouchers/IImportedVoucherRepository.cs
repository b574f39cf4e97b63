namespace ZalsaLio.Core.Infrastructure.ImportedVouchers
{
    /// <summary>
    /// Defines the properties and methods of the IImportedVoucherRepository.
    /// </summary>
    public interface IImportedVoucherRepository
    {
        /// <summary>
        /// Imports an ImportedVoucher
        /// </summary>
        /// <param name="dto"></param>
        void Import(IImportedVoucherDto dto);

        /// <summary>
        /// Delete the Imported Voucher based on the company Id
        /// </summary>
        /// <param name="companyId"></param>
        void DeleteAll(int companyId);

        /// <summary>
        /// Takes the same DTO as Import.
        /// </summary>
        void ImportAll(IImportedVoucherDto dto);

        /// <summary>
        /// Takes a company id, like DeleteAll.
        /// </summary>
        void DeleteAllRaw(int companyId);
    }
}
