namespace ZalsaLio.Core.Infrastructure.ImportedSupplier
{
    /// <summary>
    /// Defines the properties and methods of the IImportedSupplierRepository.
    /// </summary>
    public interface IImportedSupplierRepository
    {
        /// <summary>
        /// Imports an ImportedSupplier
        /// </summary>
        /// <param name="dto"></param>
        bool Import(IImportedSupplierDto dto);

        /// <summary>
        /// Delete the ImportedSupplier based on the company Id
        /// </summary>
        /// <param name="companyId"></param>
        void DeleteAll(int companyId);

        /// <summary>
        /// Method: FindSuitableSupplier
        /// Find a matching supplier based on input parameters
        /// </summary>
        /// <param name="dto"></param>
        ISupplierDtoResult FindSuitableSupplier(ISupplierFinderDto dto);


    }
}
