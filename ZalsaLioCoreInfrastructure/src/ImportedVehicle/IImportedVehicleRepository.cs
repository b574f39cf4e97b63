/*
 * Declares the repository contract for vehicle import: company lookups, vehicle id and
 * license-plate lists, inserts of manual vehicles, plates and history events, and updates of basic
 * data, inspections and ownership.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Types;

namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// Interface describing IImportedVehicleRepository abstract function 
    /// </summary>
    public interface IImportedVehicleRepository
    {
        /// <summary>
        /// Function to get matching CompanyId of the IdentityNumber.
        /// </summary>
        ICompanyDtoResult GetMatchingCompany(string corporateIdentificationNumber);
        
        /// <summary>
        /// GetImportedVehicleIdByLicensePlate
        /// </summary>
        int? GetImportedVehicleIdByLicensePlate(string licensePlate);

        /// <summary>
        /// GetCompaniesWithSyncFlag
        /// </summary>
        IEnumerable<ICompanyDtoResult> GetCompaniesWithSyncFlag();
        /// <summary>
        /// Each result row pairs a vehicle Id with its license plate and owner.
        /// </summary>
        IEnumerable<IImportedVehicleWithOwnerDtoResult> GetImportedVehiclesWithOwners();
        /// <summary>
        /// Both manual-vehicle lists are scoped by company id and return plain strings, not vehicle
        /// objects.
        /// </summary>
        IEnumerable<string> GetManuallyEnteredVehicles(int companyId);
        IEnumerable<string> GetActiveManuallyEnteredVehicles(int companyId);
        IEnumerable<string> GetImportedVehicles();
        void AddVehicleToVehicle(IManualVehicleDto vehicle);
        /// <summary>
        /// Takes only license plates, unlike AddVehicleToVehicle, which takes a full
        /// IManualVehicleDto.
        /// </summary>
        void AddManualVehiclesToImport(IEnumerable<string> licensePlates);
        void AddFreshVehiclesToImport(IEnumerable<string> freshVehicle);
        void AddVehicleHistoryEvents(IEnumerable<IVehicleHistoryEventDto> events);
        DateTime GetPreviousInspectionDetails(int vehicleId);
        /// <summary>
        /// The id is passed separately because INewImportedVehicleDto carries no id.
        /// </summary>
        void UpdateBasicVehicleData(int id, INewImportedVehicleDto vehicle);
        /// <summary>
        /// One call carries the vehicle id, inspection details, technical data and one history
        /// event together.
        /// </summary>
        void UpdateInspectedVehicle(IUpdateInspectedVehicleDto vehicle);
        /// <summary>
        /// VehicleId on the dto has a setter, so callers can fill it before this call.
        /// </summary>
        void UpdateOwnership(IChangeVehicleOwnerDto vehicle);
    }
}
