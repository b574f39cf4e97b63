/*
 * Settable carrier for an ownership change, filled by ImportedVehicleService.UpdateOwnership with
 * the vehicle id, the new owner and the matched company id or null.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;

namespace ZalsaLio.Services.ImportedVehicle;

public class ChangeVehicleOwnerDto : IChangeVehicleOwnerDto
{
    #region Implementation of IChangeVehicleOwnerDto

    public int VehicleId { get; set; }
    public int? CompanyId { get; set; }
    public string Owner { get; set; }

    #endregion
}
