/*
 * One result row of vehicle Id, license plate and owner.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    public interface IImportedVehicleWithOwnerDtoResult
    {
        int Id { get; }

        string LicensePlate { get; }

        string Owner { get; }

    }
}
