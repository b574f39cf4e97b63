using ZalsaLio.Core.Infrastructure.ImportedVehicle;

namespace ZalsaLio.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// Reduced vehicle result carrying only an id, the owner and the license plate.
    /// </summary>
    public class ImportedVehicleWithOwnerDtoResult : IImportedVehicleWithOwnerDtoResult
    {
        public int Id { get; set; }
        public string? Owner { get; set; }
        public string? LicensePlate { get; set; }
    }
}
