/*
 * Reads and writes company, vehicle and imported_vehicle rows, opening a new database context from
 * the configured connection string on every call and disposing it before returning. Company
 * lookups and plate lists are read-only. The add methods insert either full vehicle rows or
 * imported_vehicle rows that hold only a license plate. The update methods then fill in an
 * existing imported_vehicle row found by its id. Calls share no state beyond the injected options
 * and logger, but every update method needs its target row to exist already.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.ImportedVehicle;

public class ImportedVehicleRepository : IImportedVehicleRepository
{
    /// <summary>
    /// Supplies the connection string each method uses to open its own short-lived context, so
    /// nothing read from the database is cached between calls.
    /// </summary>
    private readonly ISystemOptions _systemOptions;
    /// <summary>
    /// Used only by AddVehicleToVehicle and AddFreshVehiclesToImport; every other method lets
    /// exceptions reach the caller without logging them.
    /// </summary>
    private readonly ILogger _logger;

    /// <summary>
    /// Both dependencies are stored without null checks, so a null options object fails only when a
    /// method first reads the connection string.
    /// </summary>
    public ImportedVehicleRepository(ISystemOptions systemOptions, ILogger<ImportedVehicleRepository> logger)
    {
        _systemOptions = systemOptions;
        _logger = logger;
    }
    /// <summary>
    /// Returns null when no company has the number, and SingleOrDefault throws
    /// InvalidOperationException if two or more companies share it. The comparison runs in SQL
    /// Server, so its case sensitivity follows the column collation.
    /// </summary>
    public ICompanyDtoResult GetMatchingCompany(string corporateIdentificationNumber)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            var matchingCompanies =
                from c in ctx.company
                where c.str_corporateidno == corporateIdentificationNumber
                select new CompanyDtoResult
                {
                    CompanyId = c.id,
                    CorporateIdentificationNumber = c.str_corporateidno
                };
            return matchingCompanies.SingleOrDefault();
        }
    }

    /// <summary>
    /// Inserts one vehicle row, copying every DTO field as given with no defaults or checks. Any
    /// exception, including one from SaveChanges, is logged and not rethrown, so the caller returns
    /// normally whether or not the row was stored.
    /// </summary>
    public void AddVehicleToVehicle(IManualVehicleDto vehicle)
    {
        try
        {
            using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                ctx.vehicle.Add(
                    new vehicle
                    {
                        int_company = vehicle.CompanyId,
                        str_licenseplate = vehicle.LicensePlate,
                        str_name = vehicle.Name,
                        str_brand = vehicle.Brand,
                        str_model = vehicle.Model,
                        str_modelyear = vehicle.ModelYear,
                        int_seats = vehicle.Seats,
                        str_color = vehicle.Color,
                        int_fueltype = vehicle.Fuel,
                        int_hook = vehicle.Hook,
                        int_type = vehicle.Type,
                        int_status = vehicle.Status,
                        int_category = vehicle.Category,
                        int_odometer = vehicle.OdometerKm,
                        time_odometer = vehicle.OdometerRead,
                        time_acquired = vehicle.Acquired,
                        time_created = vehicle.Created,
                        int_deleted = vehicle.Deleted,
                        str_comment = vehicle.Comment
                    }
                );
                ctx.SaveChanges();
            }
        }
        catch (Exception exception)
        {
            _logger.LogError(exception, exception.Message);
        }
    }

    /// <summary>
    /// Any nonzero flag value counts as set, so a company with 1, 2 or -1 is returned and only 0
    /// excludes it.
    /// </summary>
    public IEnumerable<ICompanyDtoResult> GetCompaniesWithSyncFlag()
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            var companies =
                from company in ctx.company
                where company.int_vehiclesyncflag != 0
                select new CompanyDtoResult
                {
                    CompanyId = company.id,
                    CorporateIdentificationNumber = company.str_corporateidno
                };
            // ToList runs the query while the context is still open; returning the deferred query
            // instead would fail when it is first enumerated after the using block has disposed
            // the context.
            return companies.ToList();
        }
    }

    public IEnumerable<string> GetImportedVehicles()
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            // Returns the plate of every imported_vehicle row, unfiltered and unordered; if a
            // plate appears in several rows, it appears that many times here.
            return ctx.imported_vehicle.Select(x => x.LicensePlate).ToList();
        }
    }

    public IEnumerable<IImportedVehicleWithOwnerDtoResult> GetImportedVehiclesWithOwners()
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            // The projection runs in the query, so only Id, LicensePlate and Owner are read, and
            // ToList materializes the DTOs before the context closes.
            var licensePlateWithOwner = ctx.imported_vehicle.Select(x => new ImportedVehicleWithOwnerDtoResult
                                                                         {
                                                                             Id = x.Id,
                                                                             LicensePlate = x.LicensePlate,
                                                                             Owner = x.Owner
                                                                         })
                                           .ToList();
            return licensePlateWithOwner;
        }
    }

    /// <summary>
    /// Only a deleted value of exactly 1 excludes a row, so a vehicle whose value is 0 or 2 still
    /// has its plate returned.
    /// </summary>
    public IEnumerable<string> GetManuallyEnteredVehicles(int companyId)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            var licensePlates = ctx.vehicle.Where(veh => veh.int_company == companyId && veh.int_deleted != 1)
                                   .Select(x => x.str_licenseplate)
                                   .ToList();
            return licensePlates;    
        }
        
    }

    public IEnumerable<string> GetActiveManuallyEnteredVehicles(int companyId)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            // Stricter than GetManuallyEnteredVehicles: besides the company and deleted filters, a
            // row needs no type or a type below 2 (0 and 1 pass, 2 does not) and a non-empty
            // plate. Returns an empty list when the company has no such vehicle.
            var licensePlates = ctx.vehicle.Where(veh =>
                                                      veh.int_company == companyId 
                                                      && (veh.int_type == null || veh.int_type < 2)
                                                      && veh.str_licenseplate.Length > 0
                                                      && veh.int_deleted != 1)
                                   .Select(x => x.str_licenseplate)
                                   .ToList();
            return licensePlates;
        }
    }

    /// <summary>
    /// Queues each plate as a new imported_vehicle row with only LicensePlate set. Plates are
    /// checked neither against existing rows nor against each other, so a repeated plate yields
    /// another row. All inserts go out in one SaveChanges call, so a failure stores none of them.
    /// An empty sequence writes nothing, and exceptions propagate without being logged.
    /// </summary>
    public void AddManualVehiclesToImport(IEnumerable<string> licensePlates)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            foreach (string licensePlate in licensePlates)
            {
                ctx.imported_vehicle.Add(new imported_vehicle
                                         {
                                             LicensePlate = licensePlate
                                         });
            }
            ctx.SaveChanges();    
        }
    }

    /// <summary>
    /// Performs the same inserts as AddManualVehiclesToImport and differs only in logging a failure
    /// before passing it on.
    /// </summary>
    public void AddFreshVehiclesToImport(IEnumerable<string> licensePlates)
    {
        try
        {
            using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                foreach (string licensePlate in licensePlates)
                {
                    ctx.imported_vehicle.Add(new imported_vehicle
                                             {
                                                 LicensePlate = licensePlate
                                             });
                }
                ctx.SaveChanges();    
            }    
        }
        catch (Exception e)
        {
            // Logged with its stack trace and, as in AddManualVehiclesToImport, passed on, so
            // the caller does not continue as if the plates were queued.
            _logger.LogError(e, e.Message);
            throw;
        }
    }

    public void AddVehicleHistoryEvents(IEnumerable<IVehicleHistoryEventDto> events)
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// Single throws InvalidOperationException before anything is changed when no imported_vehicle
    /// row has the id. CompanyId and Owner are both overwritten with whatever the DTO carries.
    /// </summary>
    public void UpdateOwnership(IChangeVehicleOwnerDto vehicle)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            var vehicleToBeUpdated = ctx.imported_vehicle.Single(x => x.Id == vehicle.VehicleId);
            vehicleToBeUpdated.CompanyId = vehicle.CompanyId;
            vehicleToBeUpdated.Owner = vehicle.Owner;
            ctx.SaveChanges();
        }
    }

    /// <summary>
    /// Overwrites the inspection and technical columns of one imported_vehicle row with the DTO
    /// values, including null ones. For an unknown id, Find returns null and the first assignment
    /// throws NullReferenceException. A null InspectionDetails or TechnicalData throws the same
    /// way.
    /// </summary>
    public void UpdateInspectedVehicle(IUpdateInspectedVehicleDto vehicle)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            var vehicleToBeUpdated = ctx.imported_vehicle.Find(vehicle.VehicleId);
            vehicleToBeUpdated.inspectionstatus = vehicle.InspectionDetails.InspectionStatus;
            vehicleToBeUpdated.lastinspectiondate = vehicle.InspectionDetails.LastInspectionDate;
            vehicleToBeUpdated.inspectionvaliduntil = vehicle.InspectionDetails.InspectionValidUntil;
            vehicleToBeUpdated.odometer = vehicle.InspectionDetails.Odometer;

            vehicleToBeUpdated.type = vehicle.TechnicalData.Type;
            vehicleToBeUpdated.typeclass = vehicle.TechnicalData.TypeClass;
            vehicleToBeUpdated.powerhp1 = vehicle.TechnicalData.PowerHp1;
            vehicleToBeUpdated.powerhp2 = vehicle.TechnicalData.PowerHp2;
            vehicleToBeUpdated.powerhp3 = vehicle.TechnicalData.PowerHp3;
            vehicleToBeUpdated.powerkw1 = vehicle.TechnicalData.PowerKw1;
            vehicleToBeUpdated.powerkw2 = vehicle.TechnicalData.PowerKw2;
            vehicleToBeUpdated.powerkw3 = vehicle.TechnicalData.PowerKw3;
            vehicleToBeUpdated.cylindervolume = vehicle.TechnicalData.CylinderVolume;
            vehicleToBeUpdated.topspeed = vehicle.TechnicalData.TopSpeed;
            vehicleToBeUpdated.fuel1 = vehicle.TechnicalData.Fuel1;
            vehicleToBeUpdated.fuel2 = vehicle.TechnicalData.Fuel2;
            vehicleToBeUpdated.fuel3 = vehicle.TechnicalData.Fuel3;
            vehicleToBeUpdated.fuelcombination = vehicle.TechnicalData.FuelCombination;
            vehicleToBeUpdated.consumption1 = vehicle.TechnicalData.Consumption1;
            vehicleToBeUpdated.consumption2 = vehicle.TechnicalData.Consumption2;
            vehicleToBeUpdated.consumption3 = vehicle.TechnicalData.Consumption3;
            vehicleToBeUpdated.co21 = vehicle.TechnicalData.Co21;
            vehicleToBeUpdated.co22 = vehicle.TechnicalData.Co22;
            vehicleToBeUpdated.co23 = vehicle.TechnicalData.Co23;
            vehicleToBeUpdated.transmission = vehicle.TechnicalData.Transmission;
            vehicleToBeUpdated.fourwheeldrive = vehicle.TechnicalData.FourWheelDrive;
            vehicleToBeUpdated.soundlevel1 = vehicle.TechnicalData.SoundLevel1;
            vehicleToBeUpdated.soundlevel2 = vehicle.TechnicalData.SoundLevel2;
            vehicleToBeUpdated.soundlevel3 = vehicle.TechnicalData.SoundLevel3;
            vehicleToBeUpdated.numberofpassengers = vehicle.TechnicalData.NumberOfPassengers;
            vehicleToBeUpdated.passengerairbag = vehicle.TechnicalData.PassengerAirbag;
            vehicleToBeUpdated.pulley1 = vehicle.TechnicalData.Pulley1;
            vehicleToBeUpdated.pulley2 = vehicle.TechnicalData.Pulley2;
            vehicleToBeUpdated.chassicode1 = vehicle.TechnicalData.ChassiCode1;
            vehicleToBeUpdated.chassicode2 = vehicle.TechnicalData.ChassiCode2;
            vehicleToBeUpdated.chassi = vehicle.TechnicalData.Chassi;
            vehicleToBeUpdated.color = vehicle.TechnicalData.Color;
            vehicleToBeUpdated.length = vehicle.TechnicalData.Length;
            vehicleToBeUpdated.width = vehicle.TechnicalData.Width;
            vehicleToBeUpdated.height = vehicle.TechnicalData.Height;
            vehicleToBeUpdated.KerbWeight = vehicle.TechnicalData.KerbWeight;
            vehicleToBeUpdated.GrossWeight = vehicle.TechnicalData.GrossWeight;
            vehicleToBeUpdated.LadenMass = vehicle.TechnicalData.LadenMass;
            // Several entity and DTO names differ from here on; for example,
            // UnbrakedTrailerMaxGrossWeight takes UnbrakedTrailerMaximumAllowedWeight and
            // BrakedTrailerMaxGrossWeight takes BrakedTrailerGrossWeight, so check each pair when
            // adding or renaming a field.
            vehicleToBeUpdated.UnbrakedTrailerMaxGrossWeight = vehicle.TechnicalData.UnbrakedTrailerMaximumAllowedWeight;
            vehicleToBeUpdated.BrakedTrailerMaxGrossWeight = vehicle.TechnicalData.BrakedTrailerGrossWeight;
            vehicleToBeUpdated.BrakedTrailerMaxTotalWeightB = vehicle.TechnicalData.BrakedTrailerMaximumAllowedWeightB;
            vehicleToBeUpdated.BrakedTrailerMaxTotalWeightBExtended = vehicle.TechnicalData.BrakedTrailerMaximumWeightAllowedBExtended;
            vehicleToBeUpdated.BrakedTrailerMaxCombinedGrossWeight = vehicle.TechnicalData.BrakedTrailerMaxCombinedGrossWeight;
            vehicleToBeUpdated.tirefront = vehicle.TechnicalData.TireFront;
            vehicleToBeUpdated.tireback = vehicle.TechnicalData.TireBack;
            vehicleToBeUpdated.rimfront = vehicle.TechnicalData.RimFront;
            vehicleToBeUpdated.rimback = vehicle.TechnicalData.RimBack;
            vehicleToBeUpdated.axlewidth1 = vehicle.TechnicalData.AxleWidth1;
            vehicleToBeUpdated.axlewidth2 = vehicle.TechnicalData.AxleWidth2;
            vehicleToBeUpdated.axlewidth3 = vehicle.TechnicalData.AxleWidth3;
            vehicleToBeUpdated.axlewidthmin1 = vehicle.TechnicalData.AxleWidthMin1;
            vehicleToBeUpdated.axlewidthmin2 = vehicle.TechnicalData.AxleWidthMin2;
            vehicleToBeUpdated.axlewidthmin3 = vehicle.TechnicalData.AxleWidthMin3;
            vehicleToBeUpdated.category = vehicle.TechnicalData.Category;
            vehicleToBeUpdated.eeg = vehicle.TechnicalData.Eeg;
            vehicleToBeUpdated.nox1 = vehicle.TechnicalData.Nox1;
            vehicleToBeUpdated.nox2 = vehicle.TechnicalData.Nox2;
            vehicleToBeUpdated.nox3 = vehicle.TechnicalData.Nox3;
            vehicleToBeUpdated.thcnox1 = vehicle.TechnicalData.ThcNox1;
            vehicleToBeUpdated.thcnox2 = vehicle.TechnicalData.ThcNox2;
            vehicleToBeUpdated.thcnox3 = vehicle.TechnicalData.ThcNox3;
            vehicleToBeUpdated.ecoclass = vehicle.TechnicalData.EcoClass;
            vehicleToBeUpdated.emissionclass = vehicle.TechnicalData.EmissionClass;
            vehicleToBeUpdated.euroncap = vehicle.TechnicalData.EuroNcap;
            // The row loaded by Find is tracked, so this one SaveChanges writes all the modified
            // columns together, and nothing is stored if it throws.
            ctx.SaveChanges();
        }
    }

    /// <summary>
    /// Reads only the lastinspectiondate column of the row. Single throws InvalidOperationException
    /// when the id matches no row, so the caller never gets a default date.
    /// </summary>
    public DateTime GetPreviousInspectionDetails(int vehicleId)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            var lastInspectionDate = ctx.imported_vehicle
                                        .Where(x => x.Id == vehicleId)
                                        .Select(x => x.lastinspectiondate)
                                        .Single();
            return lastInspectionDate;
        }
    }

    public int? GetImportedVehicleIdByLicensePlate(string licensePlate)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            // No ordering is applied, so when several rows share the plate, the database decides
            // whose id is returned. The result is null when no row has the plate.
            var importedVehicle = ctx.imported_vehicle.FirstOrDefault(x => x.LicensePlate == licensePlate);
            return importedVehicle?.Id;
        }
    }

    /// <summary>
    /// Fills the identity and registration fields of an existing imported_vehicle row, such as one
    /// whose id came from GetImportedVehicleIdByLicensePlate. As in UpdateInspectedVehicle, an
    /// unknown id makes Find return null and the first assignment throw NullReferenceException.
    /// </summary>
    public void UpdateBasicVehicleData(int id, INewImportedVehicleDto vehicle)
    {
        using (var ctx = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
        {
            var vehicleToBeUpdated = ctx.imported_vehicle.Find(id);
            vehicleToBeUpdated.Vin = vehicle.Vin;
            vehicleToBeUpdated.manufacturer = vehicle.Manufacturer;
            vehicleToBeUpdated.model = vehicle.Model;
            vehicleToBeUpdated.vehicleyear = vehicle.VehicleYear;
            vehicleToBeUpdated.modelyear = vehicle.ModelYear;
            vehicleToBeUpdated.reusedlicenseplate = vehicle.ReusedLicensePlate;
            vehicleToBeUpdated.origin = vehicle.Origin;
            vehicleToBeUpdated.manufacturingdate = vehicle.ManufacturingDate;
            vehicleToBeUpdated.manufacturingcountry = vehicle.ManufacturingCountry;
            vehicleToBeUpdated.firstregistrationdate = vehicle.FirstRegistrationDate;
            vehicleToBeUpdated.firstdateintraffic = vehicle.FirstDateInTraffic;
            ctx.SaveChanges();
        }
    }
}
