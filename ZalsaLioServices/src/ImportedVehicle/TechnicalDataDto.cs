/*
 * Forwards a technical data model as ITechnicalDataDto, with one member per model member, reading
 * the model each time a property is accessed. UpdateInspectedVehicleDto creates one from the fresh
 * technical data that UpdateInspectionDetails receives, so the repository sees exactly the values
 * the caller supplied.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;

namespace ZalsaLio.Services.ImportedVehicle;

public class TechnicalDataDto : ITechnicalDataDto
{
    private readonly ITechnicalDataModel _technicalData;

    public TechnicalDataDto(ITechnicalDataModel technicalData)
    {
        _technicalData = technicalData;
    }

    #region Implementation of ITechnicalDataDto

    /// <summary>
    /// Text values pass through without parsing or trimming, so units and formatting stay as the
    /// model carries them.
    /// </summary>
    public string Type => _technicalData.Type;
    public string TypeClass => _technicalData.TypeClass;
    /// <summary>
    /// Each numbered member from 1 to 3 maps to the model member with the same number. No slot
    /// falls back to another, so an empty slot stays empty.
    /// </summary>
    public string PowerHp1 => _technicalData.PowerHp1;
    public string PowerHp2 => _technicalData.PowerHp2;
    public string PowerHp3 => _technicalData.PowerHp3;
    public string PowerKw1 => _technicalData.PowerKw1;
    public string PowerKw2 => _technicalData.PowerKw2;
    public string PowerKw3 => _technicalData.PowerKw3;
    public string CylinderVolume => _technicalData.CylinderVolume;
    public string TopSpeed => _technicalData.TopSpeed;
    public string Fuel1 => _technicalData.Fuel1;
    public string Fuel2 => _technicalData.Fuel2;
    public string Fuel3 => _technicalData.Fuel3;
    public string FuelCombination => _technicalData.FuelCombination;
    public string Consumption1 => _technicalData.Consumption1;
    public string Consumption2 => _technicalData.Consumption2;
    public string Consumption3 => _technicalData.Consumption3;
    public string Co21 => _technicalData.Co21;
    public string Co22 => _technicalData.Co22;
    public string Co23 => _technicalData.Co23;
    public string Transmission => _technicalData.Transmission;
    /// <summary>
    /// FourWheelDrive, NumberOfPassengers and PassengerAirbag are non-nullable ints, so they always
    /// hold a number, unlike the nullable size and weight members below.
    /// </summary>
    public int FourWheelDrive => _technicalData.FourWheelDrive;
    public string SoundLevel1 => _technicalData.SoundLevel1;
    public string SoundLevel2 => _technicalData.SoundLevel2;
    public string SoundLevel3 => _technicalData.SoundLevel3;
    public int NumberOfPassengers => _technicalData.NumberOfPassengers;
    public int PassengerAirbag => _technicalData.PassengerAirbag;
    public string Pulley1 => _technicalData.Pulley1;
    public string Pulley2 => _technicalData.Pulley2;
    public string ChassiCode1 => _technicalData.ChassiCode1;
    public string ChassiCode2 => _technicalData.ChassiCode2;
    public string Chassi => _technicalData.Chassi;
    public string Color => _technicalData.Color;
    /// <summary>
    /// Nullable dimension and weight values keep null instead of becoming 0, so a missing measure
    /// can still be told apart from zero.
    /// </summary>
    public int? Length => _technicalData.Length;
    public int? Width => _technicalData.Width;
    public int? Height => _technicalData.Height;
    public int? KerbWeight => _technicalData.KerbWeight;
    public int? GrossWeight => _technicalData.GrossWeight;
    public int? LadenMass => _technicalData.LadenMass;
    public int? UnbrakedTrailerMaximumAllowedWeight => _technicalData.UnbrakedTrailerMaximumAllowedWeight;
    public int? BrakedTrailerGrossWeight => _technicalData.BrakedTrailerGrossWeight;
    public int? BrakedTrailerMaximumAllowedWeightB => _technicalData.BrakedTrailerMaximumAllowedWeightB;
    public int? BrakedTrailerMaximumWeightAllowedBExtended => _technicalData.BrakedTrailerMaximumWeightAllowedBExtended;
    public int? BrakedTrailerMaxCombinedGrossWeight => _technicalData.BrakedTrailerMaxCombinedGrossWeight;
    public string TireFront => _technicalData.TireFront;
    public string TireBack => _technicalData.TireBack;
    public string RimFront => _technicalData.RimFront;
    public string RimBack => _technicalData.RimBack;
    /// <summary>
    /// Axle widths come in three numbered pairs, plain and minimum, and each is forwarded
    /// separately.
    /// </summary>
    public int? AxleWidth1 => _technicalData.AxleWidth1;
    public int? AxleWidth2 => _technicalData.AxleWidth2;
    public int? AxleWidth3 => _technicalData.AxleWidth3;
    public int? AxleWidthMin1 => _technicalData.AxleWidthMin1;
    public int? AxleWidthMin2 => _technicalData.AxleWidthMin2;
    public int? AxleWidthMin3 => _technicalData.AxleWidthMin3;
    /// <summary>
    /// Category here is a string, unlike the nullable int Category on the manual vehicle DTOs.
    /// </summary>
    public string Category => _technicalData.Category;
    public string Eeg => _technicalData.Eeg;
    public string Nox1 => _technicalData.Nox1;
    public string Nox2 => _technicalData.Nox2;
    public string Nox3 => _technicalData.Nox3;
    public string ThcNox1 => _technicalData.ThcNox1;
    public string ThcNox2 => _technicalData.ThcNox2;
    public string ThcNox3 => _technicalData.ThcNox3;
    public string EcoClass => _technicalData.EcoClass;
    public string EmissionClass => _technicalData.EmissionClass;
    public string EuroNcap => _technicalData.EuroNcap;

    #endregion
}
