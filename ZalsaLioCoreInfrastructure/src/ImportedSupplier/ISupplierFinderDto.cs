namespace ZalsaLio.Core.Infrastructure.ImportedSupplier
{
    /// <summary>
    /// Search criteria for FindSuitableSupplier. It spells OrganisationNumber, while the imported
    /// supplier spells OrganizationNumber.
    /// </summary>
    public interface ISupplierFinderDto
    {
        /// <summary>
        /// Supplier CompanyId
        /// </summary>
        System.Nullable<int> Company { get; }

        /// <summary>
        /// SuplierFinder OrganizationNumber
        /// </summary>
        string OrganisationNumber { get; }

        /// <summary>
        /// SuplierFinder Pgiro
        /// </summary>
        string Pgiro { get; }

        /// <summary>
        /// SuplierFinder Bgiro
        /// </summary>
        string Bgiro { get; }
    }
}
