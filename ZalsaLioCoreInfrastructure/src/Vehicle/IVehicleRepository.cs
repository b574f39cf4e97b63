/*
 * Asynchronous vehicle access: it lists a company's vehicles with license plates and stores an
 * external id and system on one vehicle. Both methods return Task, so callers await them.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.Core.Infrastructure.Vehicle;

public interface IVehicleRepository
{
    Task<IEnumerable<VehicleModel>> ByCompanyWithLicensePlate(int companyId);
    Task SetExternalIdAndSystem(int vehicleId, string externalId, string externalSystem);
}
