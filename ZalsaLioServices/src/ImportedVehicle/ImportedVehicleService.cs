/*
 * Coordinates vehicle import work over a single repository. It compares license-plate lists to
 * find vehicles not yet queued for import, copies manually entered vehicles into the vehicle
 * store, and applies fresh inspection, ownership and basic-data results to vehicles already
 * imported. Service-level models are wrapped in DTO classes before they reach the repository, and
 * repository results are wrapped in model classes on the way out. The service keeps no state
 * besides the repository.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.Core.Types.Enums;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Services.ImportedVehicle;

public class ImportedVehicleService : IImportedVehicleService
{
    private readonly IImportedVehicleRepository _importedVehicleRepository;

    public ImportedVehicleService(IImportedVehicleRepository importedVehicleRepository)
    {
        _importedVehicleRepository = importedVehicleRepository;
    }

    public IEnumerable<ICompanyModelResult> GetCompaniesWithImportFlag()
    {
        // Each company result from the repository's sync-flag query is wrapped in a
        // CompanyModelResult. Select is deferred, so the wrapping happens only as the caller
        // iterates.
        return _importedVehicleRepository.GetCompaniesWithSyncFlag().Select(x => new CompanyModelResult(x));
    }

    public void AddNewManuallyAddedVehiclesToImport(int companyId)
    {
        // Plates already queued for import, with empty strings skipped. This list is not filtered
        // by company.
        var manuallyAddedLicensePlates = _importedVehicleRepository.GetImportedVehicles().Where(licensePlate => licensePlate.Length > 0);

        // Except keeps the company's active manually entered plates that are not imported for any
        // company, and it also drops repeats, so a plate listed twice is queued once.
        var manuallyEntered = _importedVehicleRepository.GetActiveManuallyEnteredVehicles(companyId).Except(manuallyAddedLicensePlates);

        _importedVehicleRepository.AddManualVehiclesToImport(manuallyEntered);
    }

    public IEnumerable<string> GetNewFreshVehicles(IEnumerable<string> freshVehicles)
    {
        // Returns the given plates minus those already imported, without repeats. For example,
        // fresh {A, B, B} with imported {A} yields {B}. Unlike the manual path, empty strings are
        // not filtered here.
        return freshVehicles.Except(_importedVehicleRepository.GetImportedVehicles());
    }

    public void AddNewAutomaticallyAddedVehiclesToImport(ICollection<string> licensePlates)
    {
        _importedVehicleRepository.AddFreshVehiclesToImport(licensePlates);
    }

    public void AddNewVehiclesToVehicle(IEnumerable<IManualVehicleModel> vehicles)
    {
        foreach (var manualVehicleModel in vehicles)
        {
            // The company's manually entered plates are fetched again for every vehicle in the
            // loop. A vehicle is added only when its plate is not yet entered for its own company.
            if (!_importedVehicleRepository.GetManuallyEnteredVehicles(manualVehicleModel.CompanyId).Contains(manualVehicleModel.LicensePlate))
            {
                IManualVehicleDto dto = new ManualVehicleDto(manualVehicleModel);
                    
                _importedVehicleRepository.AddVehicleToVehicle(dto);
            }
        }
    }

    public IEnumerable<IImportedVehicleWithOwnerModel> GetImportedVehiclesWithOwners()
    {
        return _importedVehicleRepository.GetImportedVehiclesWithOwners().Select(x => new ImportedVehicleWithOwnerModel(x));
    }

    public void UpdateInspectionDetails(IImportedVehicleWithOwnerModel importedVehicle, IInspectionDetailsModel freshInspectionDetails, ITechnicalDataModel freshTechnicalData, IBasicDataModel freshBasicData)
    {
        // The stored last inspection date is compared with the fresh one. DateTime equality
        // includes the time part, so any difference counts as a new inspection.
        var previousDate = GetPreviousInspectionDetails(importedVehicle.Id);
            
        (string eventString, string inspectionStatus, VehicleHistoryEvent vehicleHistoryEvent) = (string.Empty, string.Empty, VehicleHistoryEvent.Created);

        //if they are equal we return
        if (freshInspectionDetails.LastInspectionDate == previousDate)
        {
            return;
        }

        //we have a new last inspection date and then we check the validity
        if (freshInspectionDetails.InspectionValidUntil < DateTime.Today)
        {
            //invalid and thus we need to ban the vehicle
            inspectionStatus = "Körförbud";
            eventString = "Fick körförbud.";
            vehicleHistoryEvent = VehicleHistoryEvent.InspectionHasRedTag;
        }
        else if (freshInspectionDetails.InspectionValidUntil >= DateTime.Today && (freshInspectionDetails.InspectionValidUntil - freshInspectionDetails.LastInspectionDate).Days > 30)
        {
            // The >= Today test always holds here because earlier dates took the first branch.
            // Approval then needs more than 30 whole days between the last inspection and
            // valid-until, so a gap of 31 days passes.
            inspectionStatus = "Godkänd";
            eventString = "Godkändes vid kontrollbesiktning.";
            vehicleHistoryEvent = VehicleHistoryEvent.ApprovedForTraffic;
        }
        else
        {
            // Reached when valid-until is today or later but at most 30 days after the last
            // inspection, for example 20 days. This is read as a failed inspection that requires a
            // follow-up check.
            inspectionStatus = "Ombesiktning";
            eventString = "Underkändes vid kontrollbesiktning, med krav på efterkontroll.";
            vehicleHistoryEvent = VehicleHistoryEvent.InspectionHasFailed;
        }

        // The status is written onto the caller's own fresh inspection model, which the DTO built
        // below then reads.
        freshInspectionDetails.InspectionStatus = inspectionStatus;
            
        // The history event is dated with the inspection date, not today, and carries the event
        // text chosen above.
        IUpdateInspectedVehicleModelResult modelResult = new UpdateInspectedVehicleModelResult()
        {
            VehicleId = importedVehicle.Id,
            InspectionDetails = freshInspectionDetails,
            TechnicalData = freshTechnicalData,
            VehicleHistoryEvent = new VehicleHistoryEventModel()
            {
                VehicleId = importedVehicle.Id,
                Date = freshInspectionDetails.LastInspectionDate,
                Event = eventString,
            }
        };

        // UpdateInspectedVehicleDto wraps the inspection, technical and history parts in their own
        // DTOs for the single repository update.
        IUpdateInspectedVehicleDto dto = new UpdateInspectedVehicleDto(modelResult);

        _importedVehicleRepository.UpdateInspectedVehicle(dto);
    }

    /// <summary>
    /// Returns the repository's stored last inspection date for the vehicle, which
    /// UpdateInspectionDetails uses as its change check.
    /// </summary>
    public DateTime GetPreviousInspectionDetails(int vehicleId) => _importedVehicleRepository.GetPreviousInspectionDetails(vehicleId);

    public void UpdateOwnership(IImportedVehicleWithOwnerModel importedVehicle, IVehicleWithOwnerModel freshVehicleInformation)
    {
        // String Equals is ordinal and case-sensitive, so owners that differ only in case count as
        // a change. An unchanged owner skips both the company lookup and the update.
        if (freshVehicleInformation.Owner.Equals(importedVehicle.Owner))
        {
            return;
        }
            
        ChangeVehicleOwnerDto dto = new ChangeVehicleOwnerDto()
        {
            VehicleId = importedVehicle.Id,
            Owner = freshVehicleInformation.Owner,
        };
            
        // The company is looked up by the new owner text. When none matches, CompanyId stays null,
        // so the vehicle is stored with an owner but no linked company.
        ICompanyDtoResult companyDtoResult = _importedVehicleRepository.GetMatchingCompany(freshVehicleInformation.Owner);

        if (companyDtoResult == null)
        {
            dto.CompanyId = null;
        }
            
        if (companyDtoResult != null)
        {
            dto.CompanyId = companyDtoResult.CompanyId;
        }
            

        _importedVehicleRepository.UpdateOwnership(dto);
    }

    /// <summary>
    /// Events are wrapped lazily through Select, so each DTO is created only as the repository
    /// enumerates the sequence.
    /// </summary>
    public void AddVehicleHistoryEvents(IEnumerable<IVehicleHistoryEventModel> events) => 
        _importedVehicleRepository.AddVehicleHistoryEvents(events.Select(x => new VehicleHistoryEventDto(x)));

    public void ValidateBasicVehicleData(INewImportedVehicleModel vehicle)
    {
        // Only a plate that already has an imported vehicle gets its basic data updated. An
        // unknown plate is ignored without any error.
        int? id = _importedVehicleRepository.GetImportedVehicleIdByLicensePlate(vehicle.LicensePlate);

        if (id != null)
        {
            _importedVehicleRepository.UpdateBasicVehicleData(id.Value, new NewImportedVehicleDto(vehicle));
        }
    }
}
