/*
 * Runs the scheduled import of vehicle data from the Biluppgifter API. The factory is chosen when
 * a sync config's ResourceType matches ImportBiluppgifter, and it hands its injected service, API
 * client and logger to each new sync. Run goes through each company flagged for import. For each
 * one it queues manually added vehicles, fetches the company's vehicles by corporate number,
 * stores them and queues the fresh license plates. It then refreshes owner, basic, inspection and
 * technical data for each imported vehicle with owners, logging an error on one vehicle and moving
 * on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

namespace ZalsaLio.ExternalSync.Biluppgifter.Imports;

public class ImportBiluppgifterFactory : IExternalSyncFactory
{
    private readonly IImportedVehicleService _importedVehicleService;
    private readonly IBiluppgifterApi _biluppgifterApi;
    private readonly ILogger<ImportBiluppgifter> _logger;


    public ImportBiluppgifterFactory(IImportedVehicleService importedVehicleService,
        IBiluppgifterApi biluppgifterApi, ILogger<ImportBiluppgifter> logger)
    {
        _importedVehicleService = importedVehicleService;
        _biluppgifterApi = biluppgifterApi;
        _logger = logger;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBiluppgifter;
    }

    /// <summary>
    /// The config argument is not read; every sync gets the same shared dependencies.
    /// </summary>
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        return new ImportBiluppgifter(_importedVehicleService, _biluppgifterApi, _logger);
    }
}

public class ImportBiluppgifter : BaseExternalSync
{
    private readonly IImportedVehicleService _importedVehicleService;
    private readonly IBiluppgifterApi _biluppgifterApi;
    private readonly ILogger<ImportBiluppgifter> _logger;

    public ImportBiluppgifter(IImportedVehicleService importedVehicleService, 
        IBiluppgifterApi biluppgifterApi, ILogger<ImportBiluppgifter> logger)
    {
        _importedVehicleService = importedVehicleService;
        _biluppgifterApi = biluppgifterApi;
        _logger = logger;
    }
    public override IExternalSyncResult Run()
    {
        foreach (var company in _importedVehicleService.GetCompaniesWithImportFlag())
        {
            // Companies without a corporate identification number are skipped, since the API
            // lookup is made with it.
            if (string.IsNullOrEmpty(company.CorporateIdentificationNumber))
                continue;

            _importedVehicleService.AddNewManuallyAddedVehiclesToImport(company.CompanyId);
            var data = _biluppgifterApi.GetVehicles(company.CorporateIdentificationNumber);
            // Select is lazy, so each ManualVehicleModel is built only when
            // AddNewVehiclesToVehicle enumerates it; a missing Data, Vehicle or VehicleData gives
            // an empty list.
            var vehicleDataFromBiluppgifter = data.Data?.Vehicle?.VehicleData?.Select(vehicle => new ManualVehicleModel(company.CompanyId, vehicle)) ??
                                              new List<ManualVehicleModel>();

            _importedVehicleService.AddNewVehiclesToVehicle(vehicleDataFromBiluppgifter);

            // When the response has no vehicle list, an empty sequence is passed here.
            var licensePlates = _importedVehicleService.GetNewFreshVehicles(data.Data?.Vehicle?.VehicleData?.Select(vehicle => vehicle.Attributes.LicensePlate) ?? new List<string>()).ToList();
            _importedVehicleService.AddNewAutomaticallyAddedVehiclesToImport(licensePlates);

            // This list is fetched again on each pass of the company loop, and each vehicle costs
            // up to five API calls.
            foreach (var importedVehicle in _importedVehicleService.GetImportedVehiclesWithOwners())
            {
                try
                {
                    var ownerFromBiluppgifter = _biluppgifterApi.GetVehicleWithOwner(importedVehicle.LicensePlate);

                    // A vehicle with no owner response is skipped before any other lookup or
                    // update.
                    if (ownerFromBiluppgifter == null)
                        continue;

                    _importedVehicleService.ValidateBasicVehicleData(
                        new NewImportedVehicleModel(_biluppgifterApi.GetVehicle(importedVehicle.LicensePlate)));

                    _importedVehicleService.UpdateOwnership(importedVehicle, new OwnerModel(ownerFromBiluppgifter));

                    var basicInformation =
                        new BasicDataModel(_biluppgifterApi.GetVehicleWithBasic(importedVehicle.LicensePlate));
                    var inspectionInformation =
                        new InspectionDetailsModel(_biluppgifterApi.GetVehicleWithInspection(importedVehicle.LicensePlate));
                    // The technical model takes the basic model so that its Type and TypeClass
                    // come from the basic response.
                    var technical =
                        new TechnicalDataModel(_biluppgifterApi.GetVehicleWithTechnical(importedVehicle.LicensePlate), basicInformation);

                    _importedVehicleService.UpdateInspectionDetails(importedVehicle, inspectionInformation, technical, basicInformation);
                }
                catch (Exception ex)
                {
                    // Any exception for one plate, whether from the API or the service, is logged
                    // and the next vehicle is processed.
                    _logger.LogError(ex, $"ImportBiluppgifter: Error processing vehicle with license plate: '{importedVehicle.LicensePlate}'");
                }
            }
        }
        // The result reports changes even when no company or vehicle was processed.
        return CompletedWithChanges();
    }

    private void RemoveVehicleOwners(ICompanyModelResult company, IEnumerable<(int vehicleId, string licensePlate)> vehiclesToDelete)
    {
    }
}
