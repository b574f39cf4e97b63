namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// DTO containing ``MatchingCompany`` data
    /// </summary>
    public interface ICompanyDtoResult
    {
        /// <summary>
        /// Company's Id.
        /// </summary>
        int CompanyId { get; }
        
        /// <summary>
        /// Corporate identification number.
        /// </summary>
        string CorporateIdentificationNumber { get; }
    }

}
