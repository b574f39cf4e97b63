/*
 * Flat result shape for one imported vehicle record, exposed through IImportedVehicleDtoResult. It
 * holds only auto-properties with no logic, so every value is whatever the filling code assigns.
 * Measurements such as odometer, speed, power, consumption and emissions are carried as text,
 * while dimensions and weights are nullable integers. Readers must parse the text fields
 * themselves and treat a null integer as absent, which is different from zero.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using System;

namespace ZalsaLio.Infrastructure.ImportedVehicle
{
    /// <summary>
    /// CompanyId is nullable here, unlike the non-nullable id in CompanyDtoResult, so a vehicle can
    /// carry no company.
    /// </summary>
    public class ImportedVehicleDtoResult : IImportedVehicleDtoResult
    {
        public int VehicleId { get; set; }
        public int? CompanyId { get; set; }
        public string? Owner { get; set; }
        public string? LicensePlate { get; set; }
        /// <summary>
        /// InspectionStatus is declared non-nullable but has no initializer, so it stays null until
        /// the filling code assigns it.
        /// </summary>
        public string InspectionStatus { get; set; }
        /// <summary>
        /// Non-nullable DateTime properties that are never assigned read as DateTime.MinValue, so a
        /// missing date cannot be told apart from that value.
        /// </summary>
        public DateTime LastInspectionDate { get; set; }
        public DateTime InspectionValidUntil { get; set; }
        public string? Odometer { get; set; }
        public string? Manufacturer { get; set; }
        public string? Model { get; set; }
        public string? Type { get; set; }
        public string? TypeClass { get; set; }
        public int VehicleYear { get; set; }
        public int ModelYear { get; set; }
        /// <summary>
        /// ReusedLicensePlate, Leasing, BoughtOnCredit, FourWheelDrive and PassengerAirbag are
        /// plain ints, and the class puts no range on them.
        /// </summary>
        public int ReusedLicensePlate { get; set; }
        public string? VehicleStatus { get; set; }
        public string? Origin { get; set; }
        /// <summary>
        /// ManufacturingDate is text rather than DateTime, unlike the other dates, so no date
        /// parsing happens here.
        /// </summary>
        public string? ManufacturingDate { get; set; }
        public string? ManufacturingCountry { get; set; }
        public DateTime FirstRegistrationDate { get; set; }
        public DateTime FirstDateInTraffic { get; set; }
        public int Leasing { get; set; }
        public int BoughtOnCredit { get; set; }
        public int NumberOfOwners { get; set; }
        public DateTime LastChangeOfOwnership { get; set; }
        public int? Tax { get; set; }
        public int? MalusTax { get; set; }
        public string? TaxMonth { get; set; }
        /// <summary>
        /// The numbered properties come in independent sets of three, and nothing here requires a
        /// slot filled in one set to be filled in the others.
        /// </summary>
        public string? PowerHp1 { get; set; }
        public string? PowerHp2 { get; set; }
        public string? PowerHp3 { get; set; }
        public string? PowerKw1 { get; set; }
        public string? PowerKw2 { get; set; }
        public string? PowerKw3 { get; set; }
        public string? CylinderVolume { get; set; }
        public string? TopSpeed { get; set; }
        public string? Fuel1 { get; set; }
        public string? Fuel2 { get; set; }
        public string? Fuel3 { get; set; }
        public string? FuelCombination { get; set; }
        public string? Consumption1 { get; set; }
        public string? Consumption2 { get; set; }
        public string? Consumption3 { get; set; }
        public string? Co21 { get; set; }
        public string? Co22 { get; set; }
        public string? Co23 { get; set; }
        public string? Transmission { get; set; }
        public int FourWheelDrive { get; set; }
        public string? SoundLevel1 { get; set; }
        public string? SoundLevel2 { get; set; }
        public string? SoundLevel3 { get; set; }
        public int NumberOfPassengers { get; set; }
        public int PassengerAirbag { get; set; }
        public string? Pulley1 { get; set; }
        public string? Pulley2 { get; set; }
        public string? ChassiCode1 { get; set; }
        public string? ChassiCode2 { get; set; }
        public string? Chassi { get; set; }
        public string? Color { get; set; }
        /// <summary>
        /// Null here means no value was supplied, whereas a zero would be stored as zero.
        /// </summary>
        public int? Length { get; set; }
        public int? Width { get; set; }
        public int? Height { get; set; }
        public int? KerbWeight { get; set; }
        public int? GrossWeight { get; set; }
        public int? LadenMass { get; set; }
        public int? UnbrakedTrailerMaximumAllowedWeight { get; set; }
        public int? BrakedTrailerGrossWeight { get; set; }
        public int? BrakedTrailerMaximumAllowedWeightB { get; set; }
        public int? BrakedTrailerMaximumWeightAllowedBExtended { get; set; }
        public string? TireFront { get; set; }
        public string? TireBack { get; set; }
        public string? RimFront { get; set; }
        public string? RimBack { get; set; }
        /// <summary>
        /// AxleWidth1 is non-nullable, so an unset first axle width reads as 0, while widths 2 and
        /// 3 read as null.
        /// </summary>
        public int AxleWidth1 { get; set; }
        public int? AxleWidth2 { get; set; }
        public int? AxleWidth3 { get; set; }
        public int? AxleWidthMin1 { get; set; }
        public int? AxleWidthMin2 { get; set; }
        public int? AxleWidthMin3 { get; set; }
        public string? Category { get; set; }
        public string? Eeg { get; set; }
        public string? Nox1 { get; set; }
        public string? Nox2 { get; set; }
        public string? Nox3 { get; set; }
        public string? ThcNox1 { get; set; }
        public string? ThcNox2 { get; set; }
        public string? ThcNox3 { get; set; }
        public string? EcoClass { get; set; }
        public string? EmissionClass { get; set; }
        public string? EuroNcap { get; set; }
    }
}
