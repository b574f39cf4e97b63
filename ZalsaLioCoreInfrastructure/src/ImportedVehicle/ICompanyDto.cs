namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// Company object containing the corporate identity number
    /// </summary>
    public interface ICompanyDto
    {
        /// <summary>
        /// Corporate identity number of the company.
        /// </summary>
        string CorporateIdentityNumber { get; }
    }
}
