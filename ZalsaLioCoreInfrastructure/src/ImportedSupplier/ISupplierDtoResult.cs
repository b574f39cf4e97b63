namespace ZalsaLio.Core.Infrastructure.ImportedSupplier
{
    /// <summary>
    /// Defines the needed properties of the SupplierDtoResult.
    /// </summary>
    public interface ISupplierDtoResult
    {
        /// <summary>
        /// Supplier OrganizationNumber
        /// </summary>
        string OrganisationNumber { get; }

        /// <summary>
        /// Supplier OurCustomerNumber
        /// </summary>
        string OurCustomerNumber { get; }

        /// <summary>
        /// Supplier Number
        /// </summary>
        string SupplierNumber { get; }

        /// <summary>
        /// Supplier Hitcount, the only non-string member, returned with the match from
        /// FindSuitableSupplier.
        /// </summary>
        int Hitcount { get; }

        /// <summary>
        /// Supplier Name
        /// </summary>
        string SupplierName { get; }
    }
}
