/*
 * Adapts a technical API response to ITechnicalDataModel, which Run passes with the inspection and
 * basic models to UpdateInspectionDetails. Every value is read from Data.Technical.Data at access
 * time. Numeric readings are returned as strings, coded values such as fuel, transmission, pulley,
 * chassis code, category, eco class and emission class go through ApiConverter, and dimensions and
 * weights stay nullable ints. The combined trailer weight is the sum of gross weight and braked
 * trailer gross weight, so 2000 and 1600 give 3600, and it is null when either is null or 0.
 */
using System;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

namespace ZalsaLio.ExternalSync.Biluppgifter.Imports;

public class TechnicalDataModel : ITechnicalDataModel
{
    private readonly BiluppgifterApiVehicleTechnicalDtoResult _biluppgifter;
    /// <summary>
    /// The basic model comes from a separate API call; Type and TypeClass are taken from it rather
    /// than from the technical response.
    /// </summary>
    private readonly IBasicDataModel _basic;

    public TechnicalDataModel(BiluppgifterApiVehicleTechnicalDtoResult biluppgifter, IBasicDataModel basic)
    {
        _biluppgifter = biluppgifter;
        _basic = basic;
    }

    public string Type => _basic.Type;
    public string TypeClass => _basic.TypeClass;
    /// <summary>
    /// Power, consumption, CO2, sound level, NOx and THC+NOx each come in three numbered variants,
    /// and each variant is turned into a string on its own.
    /// </summary>
    public string PowerHp1 => _biluppgifter.Data.Technical.Data.PowerHp1.ToString();
    public string PowerHp2 => _biluppgifter.Data.Technical.Data.PowerHp2.ToString();
    public string PowerHp3 => _biluppgifter.Data.Technical.Data.PowerHp3.ToString();
    public string PowerKw1 => _biluppgifter.Data.Technical.Data.PowerKw1.ToString();
    public string PowerKw2 => _biluppgifter.Data.Technical.Data.PowerKw2.ToString();
    public string PowerKw3 => _biluppgifter.Data.Technical.Data.PowerKw3.ToString();
    public string CylinderVolume => _biluppgifter.Data.Technical.Data.CylinderVolume.ToString();
    public string TopSpeed => _biluppgifter.Data.Technical.Data.TopSpeed.ToString();
    public string Fuel1 => ApiConverter.Fuel(_biluppgifter.Data.Technical.Data.Fuel1);
    public string Fuel2 => ApiConverter.Fuel(_biluppgifter.Data.Technical.Data.Fuel2);
    public string Fuel3 => ApiConverter.Fuel(_biluppgifter.Data.Technical.Data.Fuel3);
    /// <summary>
    /// FuelCombination is turned into a string directly, unlike the three fuel codes above it,
    /// which pass through ApiConverter.Fuel.
    /// </summary>
    public string FuelCombination => _biluppgifter.Data.Technical.Data.FuelCombination.ToString();
    public string Consumption1 => _biluppgifter.Data.Technical.Data.Consumption1.ToString();
    public string Consumption2 => _biluppgifter.Data.Technical.Data.Consumption2.ToString();
    public string Consumption3 => _biluppgifter.Data.Technical.Data.Consumption3.ToString();
    public string Co21 => _biluppgifter.Data.Technical.Data.Co21.ToString();
    public string Co22 => _biluppgifter.Data.Technical.Data.Co22.ToString();
    public string Co23 => _biluppgifter.Data.Technical.Data.Co23.ToString();
    public string Transmission => ApiConverter.Transmission(_biluppgifter.Data.Technical.Data.Transmission);
    /// <summary>
    /// FourWheelDrive and PassengerAirbag are passed through Convert.ToInt32 to give an int flag.
    /// </summary>
    public int FourWheelDrive => Convert.ToInt32(_biluppgifter.Data.Technical.Data.FourWheelDrive);
    public string SoundLevel1 => _biluppgifter.Data.Technical.Data.SoundLevel1.ToString();
    public string SoundLevel2 => _biluppgifter.Data.Technical.Data.SoundLevel2.ToString();
    public string SoundLevel3 => _biluppgifter.Data.Technical.Data.SoundLevel3.ToString();
    /// <summary>
    /// This is the raw passenger count, without the extra driver seat that ManualVehicleModel.Seats
    /// adds.
    /// </summary>
    public int NumberOfPassengers => _biluppgifter.Data.Technical.Data.NumberOfPassengers;
    public int PassengerAirbag => Convert.ToInt32(_biluppgifter.Data.Technical.Data.PassengerAirbag);
    public string Pulley1 => ApiConverter.Pulley(_biluppgifter.Data.Technical.Data.Pulley1);
    public string Pulley2 => ApiConverter.Pulley(_biluppgifter.Data.Technical.Data.Pulley2);
    public string ChassiCode1 => ApiConverter.ChassiCode(_biluppgifter.Data.Technical.Data.ChassiCode1);
    public string ChassiCode2 => ApiConverter.ChassiCode(_biluppgifter.Data.Technical.Data.ChassiCode2);
    /// <summary>
    /// Chassi and Color are taken as received, while the coded chassis fields above go through
    /// ApiConverter.ChassiCode.
    /// </summary>
    public string Chassi => _biluppgifter.Data.Technical.Data.Chassi;
    public string Color => _biluppgifter.Data.Technical.Data.Color;
    /// <summary>
    /// Dimensions and weights are passed through as nullable values, so an absent value stays null.
    /// </summary>
    public int? Length => _biluppgifter.Data.Technical.Data.Length;
    public int? Width => _biluppgifter.Data.Technical.Data.Width;
    public int? Height => _biluppgifter.Data.Technical.Data.Height;
    public int? KerbWeight => _biluppgifter.Data.Technical.Data.KerbWeight;
    public int? GrossWeight => _biluppgifter.Data.Technical.Data.GrossWeight;
    public int? LadenMass => _biluppgifter.Data.Technical.Data.LadenMass;
    public int? UnbrakedTrailerMaximumAllowedWeight => _biluppgifter.Data.Technical.Data.UnbrakedTrailerMaximumAllowedWeight;
    public int? BrakedTrailerGrossWeight =>  _biluppgifter.Data.Technical.Data.BrakedTrailerGrossWeight;
    public int? BrakedTrailerMaximumAllowedWeightB => _biluppgifter.Data.Technical.Data.BrakedTrailerMaximumAllowedWeightB;
    public int? BrakedTrailerMaximumWeightAllowedBExtended => _biluppgifter.Data.Technical.Data.BrakedTrailerMaximumWeightAllowedBExtended;
    // For some reason this only gets filled when these fields are available
    public int? BrakedTrailerMaxCombinedGrossWeight =>
        _biluppgifter.Data.Technical.Data.GrossWeight != null && _biluppgifter.Data.Technical.Data.GrossWeight != 0 &&
        _biluppgifter.Data.Technical.Data.BrakedTrailerGrossWeight != null &&
        _biluppgifter.Data.Technical.Data.BrakedTrailerGrossWeight != 0
            ? _biluppgifter.Data.Technical.Data.GrossWeight + _biluppgifter.Data.Technical.Data.BrakedTrailerGrossWeight
            : null;
    /// <summary>
    /// Tire and rim sizes are passed through as the strings received.
    /// </summary>
    public string? TireFront => _biluppgifter.Data.Technical.Data.TireFront;
    public string? TireBack => _biluppgifter.Data.Technical.Data.TireBack;
    public string? RimFront => _biluppgifter.Data.Technical.Data.RimFront;
    public string? RimBack => _biluppgifter.Data.Technical.Data.RimBack;
    /// <summary>
    /// Axle widths and their minimums come in three numbered slots, each passed through as a
    /// nullable int.
    /// </summary>
    public int? AxleWidth1 => _biluppgifter.Data.Technical.Data.AxleWidth1;
    public int? AxleWidth2 => _biluppgifter.Data.Technical.Data.AxleWidth2;
    public int? AxleWidth3 => _biluppgifter.Data.Technical.Data.AxleWidth3;
    public int? AxleWidthMin1 => _biluppgifter.Data.Technical.Data.AxleWidthMin1;
    public int? AxleWidthMin2 => _biluppgifter.Data.Technical.Data.AxleWidthMin2;
    public int? AxleWidthMin3 => _biluppgifter.Data.Technical.Data.AxleWidthMin3;   
    public string Category => ApiConverter.Category(_biluppgifter.Data.Technical.Data.Category);
    public string? Eeg => _biluppgifter.Data.Technical.Data.Eeg;
    public string Nox1 => _biluppgifter.Data.Technical.Data.Nox1.ToString();
    public string Nox2 => _biluppgifter.Data.Technical.Data.Nox2.ToString();
    public string Nox3 => _biluppgifter.Data.Technical.Data.Nox3.ToString();
    public string ThcNox1 => _biluppgifter.Data.Technical.Data.ThcNox1.ToString();
    public string ThcNox2 => _biluppgifter.Data.Technical.Data.ThcNox2.ToString();
    public string ThcNox3 => _biluppgifter.Data.Technical.Data.ThcNox3.ToString();
    public string EcoClass => ApiConverter.EcoClass(_biluppgifter.Data.Technical.Data.EcoClass);
    public string EmissionClass => ApiConverter.EmissionClass(_biluppgifter.Data.Technical.Data.EmissionClass);
    public string EuroNcap => _biluppgifter.Data.Technical.Data.EuroNcap.ToString();
}
