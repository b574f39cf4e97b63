namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// New owner for an imported vehicle, passed to UpdateOwnership. VehicleId is the only settable
    /// member, so a caller can fill it in later.
    /// </summary>
    public interface IChangeVehicleOwnerDto
    {
        /// <summary>
        /// Vehicle ID.
        /// </summary>
        int VehicleId { get; set; }

        /// <summary>
        /// Company ID.
        /// </summary>
        int? CompanyId { get; }

        /// <summary>
        /// New vehicle owner corporate id.
        /// </summary>
        string Owner { get; }
    }
}
