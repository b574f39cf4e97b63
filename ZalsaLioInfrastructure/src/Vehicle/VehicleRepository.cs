/*
 * Reads and updates vehicle rows through an Entity Framework context that each call opens from the
 * configured connection string. ByCompanyWithLicensePlate lists a company's vehicles that have a
 * license plate. SetExternalIdAndSystem stamps one vehicle with an external id and system name.
 */
namespace ZalsaLio.Infrastructure.Vehicle;

using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Data.Entity;
using Core.Infrastructure.Vehicle;
using Core.SharedKernel.Configuration;
using EntityFramework;
using Microsoft.Extensions.Logging;

public class VehicleRepository : IVehicleRepository
{
    private readonly ISystemOptions _systemOptions;
    private readonly ILogger _logger;

    public VehicleRepository(ISystemOptions systemOptions, ILogger<ImportedVehicle.ImportedVehicleRepository> logger)
    {
        _systemOptions = systemOptions;
        _logger = logger;
    }

    public async Task<IEnumerable<VehicleModel>> ByCompanyWithLicensePlate(int companyId)
    {
        // The using declaration disposes the context when the method ends, which is after
        // ToListAsync completes, so the query runs while the context is open.
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);

        // Deleted vehicles are included, and Deleted is true only when int_deleted is exactly 1.
        return await db.vehicle
            .Where(v => v.int_company == companyId)
            .Where(v => v.str_licenseplate != null && v.str_licenseplate.Length > 0)
            .Select(v => new VehicleModel
            {
                id = v.id,
                str_name = v.str_name,
                str_licenseplate = v.str_licenseplate,
                str_brand = v.str_brand,
                str_model = v.str_model,
                str_modelyear = v.str_modelyear,
                int_status = v.int_status,
                int_fueltype = v.int_fueltype,
                Deleted = v.int_deleted == 1,
                time_created = v.time_created,
                time_modified = v.time_modified
            })
            .ToListAsync();
    }

    public async Task SetExternalIdAndSystem(int vehicleId, string externalId, string externalSystem)
    {
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);

        var vehicle = await db.vehicle.Where(v => v.id == vehicleId).FirstOrDefaultAsync().ConfigureAwait(false);
        // An unknown id makes the call a silent no-op.
        if (vehicle == null)
        {
            return;
        }

        vehicle.str_external_id = externalId;
        vehicle.str_external_system = externalSystem;
        // Setting the state to Modified makes the save write every mapped column of the row, not
        // only the two changed ones.
        db.Entry(vehicle).State = EntityState.Modified;
        await db.SaveChangesAsync().ConfigureAwait(false);
    }
}
