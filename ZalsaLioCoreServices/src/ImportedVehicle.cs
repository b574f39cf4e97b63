/*
 * Declares the vehicle import contract: one service plus the model shapes it exchanges. Company
 * lookups yield pairs of company id and identification number. Vehicles are passed either as
 * license plate strings or as manual vehicle models. Updates take an existing imported vehicle
 * paired with fresh inspection, technical, basic-data or owner models.
 * IInspectionDetailsModel.InspectionStatus is the only member here with a setter, so a consumer
 * can rewrite it on an instance it holds. IUpdateInspectedVehicleModelResult bundles a vehicle id
 * with inspection, technical and history-event models.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.ImportedVehicle;

public interface IBasicDataModel
{
    string Type { get; }
    string TypeClass { get; }
}

public interface ICompanyModelResult
{
    int CompanyId { get; }
    string CorporateIdentificationNumber { get; }
}

public interface IImportedVehicleService
{
    IEnumerable<ICompanyModelResult> GetCompaniesWithImportFlag();
    void AddNewManuallyAddedVehiclesToImport(int companyId);
    IEnumerable<string> GetNewFreshVehicles(IEnumerable<string> freshVehicles);
    /// <summary>
    /// Takes an ICollection rather than an IEnumerable, so callers must pass a materialized
    /// collection of plates instead of a lazy query.
    /// </summary>
    void AddNewAutomaticallyAddedVehiclesToImport(ICollection<string> licensePlates);
    void AddNewVehiclesToVehicle(IEnumerable<IManualVehicleModel> vehicles);
    IEnumerable<IImportedVehicleWithOwnerModel> GetImportedVehiclesWithOwners();
    /// <summary>
    /// ITechnicalDataModel and IBasicDataModel both expose Type and TypeClass strings, so this one
    /// call receives that pair twice.
    /// </summary>
    void UpdateInspectionDetails(IImportedVehicleWithOwnerModel importedVehicle, IInspectionDetailsModel freshInspectionDetails, ITechnicalDataModel freshTechnicalData, IBasicDataModel freshBasicData);
    /// <summary>
    /// Returns a non-nullable DateTime, so there is no null to signal a vehicle with no previous
    /// inspection.
    /// </summary>
    DateTime GetPreviousInspectionDetails(int vehicleId);
    /// <summary>
    /// The fresh side carries only an Owner string, so ownership reaches the implementation as
    /// plain text.
    /// </summary>
    void UpdateOwnership(IImportedVehicleWithOwnerModel importedVehicle, IVehicleWithOwnerModel freshVehicleInformation);
    /// <summary>
    /// Each event names its own VehicleId, so one batch can hold events for several vehicles.
    /// </summary>
    void AddVehicleHistoryEvents(IEnumerable<IVehicleHistoryEventModel> events);
    /// <summary>
    /// Returns nothing, so a failed validation can only surface through an exception or a side
    /// effect.
    /// </summary>
    void ValidateBasicVehicleData(INewImportedVehicleModel vehicle);
}

public interface IImportedVehicleWithOwnerModel
{
    int Id { get; }
    string LicensePlate { get; }
    string Owner { get; }
}

public interface IInspectionDetailsModel
{
    DateTime LastInspectionDate { get; }
    DateTime InspectionValidUntil { get; }
    /// <summary>
    /// This is the only settable property in the file; every other member is get-only.
    /// </summary>
    string InspectionStatus { get; set; }
    string Odometer { get; }
}

public interface IManualVehicleModel
{
    string LicensePlate { get; }
    string Name { get; }
    string Brand { get; }
    string Model { get; }
    string ModelYear { get; }
    /// <summary>
    /// Seats, CompanyId and Created are non-nullable, unlike the other numeric and date fields
    /// here. An absent value for them therefore reads as 0 or as the default DateTime rather than
    /// null.
    /// </summary>
    int Seats { get; }
    string Color { get; }
    int? Fuel { get; }
    int? Hook { get; }
    int? Type { get; }
    int? Status { get; }
    int? Category { get; }
    int CompanyId { get; }
    int? OdometerKm { get; }
    string OdometerRead { get; }
    string Acquired { get; }
    DateTime Created { get; }
    int? Deleted { get; }
    string Comment { get; }
}

public interface INewImportedVehicleModel
{
    string LicensePlate { get; }
    string Vin { get; }
    string Manufacturer { get; }
    string Model { get; }
    /// <summary>
    /// VehicleYear and ModelYear are ints here, while IManualVehicleModel.ModelYear is a string, so
    /// moving a year between the two models needs a conversion.
    /// </summary>
    int VehicleYear { get; }
    int ModelYear { get; }
    int ReusedLicensePlate { get; }
    string Origin { get; }
    string ManufacturingDate { get; }
    string ManufacturingCountry { get; }
    /// <summary>
    /// Both registration dates are non-nullable DateTime while ManufacturingDate is a string. An
    /// unknown registration date can only appear as the default DateTime value, not as null.
    /// </summary>
    DateTime FirstRegistrationDate { get; }
    DateTime FirstDateInTraffic { get; }
}

public interface ITechnicalDataModel
{
    string Type { get; }
    string TypeClass { get; }
    string PowerHp1 { get; }
    string PowerHp2 { get; }
    string PowerHp3 { get; }
    string PowerKw1 { get; }
    string PowerKw2 { get; }
    string PowerKw3 { get; }
    string CylinderVolume { get; }
    string TopSpeed { get; }
    string Fuel1 { get; }
    string Fuel2 { get; }
    string Fuel3 { get; }
    string FuelCombination { get; }
    string Consumption1 { get; }
    string Consumption2 { get; }
    string Consumption3 { get; }
    string Co21 { get; }
    string Co22 { get; }
    string Co23 { get; }
    string Transmission { get; }
    /// <summary>
    /// FourWheelDrive, NumberOfPassengers and PassengerAirbag are plain ints. Power, consumption,
    /// emission and sound figures are strings, so any numeric use of those string fields requires
    /// parsing by the consumer.
    /// </summary>
    int FourWheelDrive { get; }
    string SoundLevel1 { get; }
    string SoundLevel2 { get; }
    string SoundLevel3 { get; }
    int NumberOfPassengers { get; }
    int PassengerAirbag { get; }
    string Pulley1 { get; }
    string Pulley2 { get; }
    string ChassiCode1 { get; }
    string ChassiCode2 { get; }
    string Chassi { get; }
    string Color { get; }
    /// <summary>
    /// The dimensions and weights that follow are nullable ints, so unlike the plain-int fields
    /// above they can be missing.
    /// </summary>
    int? Length { get; }
    int? Width { get; }
    int? Height { get; }
    int? KerbWeight { get; }
    int? GrossWeight { get; }
    int? LadenMass { get; }
    int? UnbrakedTrailerMaximumAllowedWeight { get; }
    int? BrakedTrailerGrossWeight { get; }
    int? BrakedTrailerMaximumAllowedWeightB { get; }
    int? BrakedTrailerMaximumWeightAllowedBExtended { get; }
    int? BrakedTrailerMaxCombinedGrossWeight { get; }
    string TireFront { get; }
    string TireBack { get; }
    string RimFront { get; }
    string RimBack { get; }
    int? AxleWidth1 { get; }
    int? AxleWidth2 { get; }
    int? AxleWidth3 { get; }
    int? AxleWidthMin1 { get; }
    int? AxleWidthMin2 { get; }
    int? AxleWidthMin3 { get; }
    string Category { get; }
    string Eeg { get; }
    string Nox1 { get; }
    string Nox2 { get; }
    string Nox3 { get; }
    string ThcNox1 { get; }
    string ThcNox2 { get; }
    string ThcNox3 { get; }
    string EcoClass { get; }
    string EmissionClass { get; }
    string EuroNcap { get; }
}

public interface IUpdateInspectedVehicleModelResult
{
    int VehicleId { get; }
    IInspectionDetailsModel InspectionDetails { get; }
    ITechnicalDataModel TechnicalData { get; }
    IVehicleHistoryEventModel VehicleHistoryEvent { get; }
}

public interface IVehicleHistoryEventModel
{
    int VehicleId { get; }
    DateTime Date { get; }
    string Event { get; }
}

public interface IVehicleWithOwnerModel
{
    string Owner { get; }
}
