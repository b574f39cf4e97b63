using System;

namespace ZalsaLio.Core.Infrastructure.ImportedVehicle
{
    /// <summary>
    ///  Technical data dto. 
    /// </summary>
    public interface ITechnicalDataDto
    {
        /// <summary>
        /// Vehicle type
        /// </summary>
        string Type { get; }
        
        /// <summary>
        ///  Vehicle type Class. 
        /// </summary>
        string TypeClass { get; }

        /// <summary>
        /// Vehicle's power Hp1
        /// </summary>
        string PowerHp1 { get; }

        /// <summary>
        /// Vehicle's power Hp2
        /// </summary>
        string PowerHp2 { get; }

        /// <summary>
        /// Vehicle's power Hp3
        /// </summary>
        string PowerHp3 { get; }

        /// <summary>
        /// Vehicle's power Kw1
        /// </summary>
        string PowerKw1 { get; }

        /// <summary>
        /// Vehicle's power Kw2
        /// </summary>
        string PowerKw2 { get; }

        /// <summary>
        /// Vehicle's power Kw3
        /// </summary>
        string PowerKw3 { get; }
        
        /// <summary>
        /// Vehicle's cylinderVolume
        /// </summary>
        string CylinderVolume { get; }

        /// <summary>
        /// Vehicle's TopSpeed
        /// </summary>
        string TopSpeed { get; }

        /// <summary>
        /// Vehicle's Fuel1
        /// </summary>
        string Fuel1 { get; }

        /// <summary>
        /// Vehicle's Fuel2
        /// </summary>
        string Fuel2 { get; }

        /// <summary>
        /// Vehicle's Fue3
        /// </summary>
        string Fuel3 { get; }

        /// <summary>
        /// Vehicle's FuelCombination
        /// </summary>
        string FuelCombination { get; }

        /// <summary>
        /// Vehicle's Consumption1
        /// </summary>
        string Consumption1 { get; }

        /// <summary>
        /// Vehicle's Consumption2
        /// </summary>
        string Consumption2 { get; }

        /// <summary>
        /// Vehicle's Consumption3
        /// </summary>
        string Consumption3 { get; }

        /// <summary>
        /// Vehicle's Co21
        /// </summary>
        string Co21 { get; }

        /// <summary>
        /// Vehicle's Co22
        /// </summary>
        string Co22 { get; }
        
        /// <summary>
        /// Vehicle's Co23
        /// </summary>
        string Co23 { get; }
        
        /// <summary>
        /// Vehicle's transmission
        /// </summary>
        string Transmission { get; }

        /// <summary>
        /// Vehicle's FourWheelDrive
        /// </summary>
        int FourWheelDrive { get; }

        /// <summary>
        /// Vehicle's SoundLevel1
        /// </summary>
        string SoundLevel1 { get; }

        /// <summary>
        /// Vehicle's SoundLevel2
        /// </summary>
        string SoundLevel2 { get; }

        /// <summary>
        /// Vehicle's SoundLevel3
        /// </summary>
        string SoundLevel3 { get; }
        
        /// <summary>
        /// Vehicle's NumberOfPassengers
        /// </summary>
        int NumberOfPassengers { get; }

        /// <summary>
        ///  Vehicle's PassengerAirbag
        /// </summary>
        int PassengerAirbag { get; }

        /// <summary>
        /// Vehicle's pulley1
        /// </summary>
        string Pulley1 { get; }

        /// <summary>
        /// Vehicle's pulley2
        /// </summary>
        string Pulley2 { get; }

        /// <summary>
        /// Vehicle's ChassiCode1
        /// </summary>
        string ChassiCode1 { get; }

        /// <summary>
        /// Vehicle's ChassiCode2
        /// </summary>
        string ChassiCode2 { get; }

        /// <summary>
        /// Vehicle's Chassi
        /// </summary>
        string Chassi { get; }

        /// <summary>
        /// Vehicle's Color
        /// </summary>
        string Color { get; }

        /// <summary>
        /// Vehicle's Length
        /// </summary>
        int? Length { get; }
        
        /// <summary>
        /// Vehicle's Width
        /// </summary>
        int? Width { get; }
        
        /// <summary>
        /// Vehicle's Height
        /// </summary>
        int? Height { get; }
        
        /// <summary>
        /// Vehicle's KerbWeight
        /// </summary>
        int? KerbWeight { get; }
        
        /// <summary>
        /// Vehicle's GrossWeight
        /// </summary>
        int? GrossWeight { get; }

        /// <summary>
        /// Vehicle's LadenMass
        /// </summary>
        int? LadenMass { get; }

        /// <summary>
        /// Vehicle's UnbrakedTrailerMaximumAllowedWeight
        /// </summary>
        int? UnbrakedTrailerMaximumAllowedWeight { get; }

        /// <summary>
        /// Vehicle's BrakedTrailerGrossWeight
        /// </summary>
        int? BrakedTrailerGrossWeight { get; }

        /// <summary>
        /// Vehicle's BrakedTrailerMaximumAllowedWeightB
        /// </summary>
        int? BrakedTrailerMaximumAllowedWeightB { get; }

        /// <summary>
        /// Vehicle's BrakedTrailerMaximumWeightAllowedBExtended
        /// </summary>
        int? BrakedTrailerMaximumWeightAllowedBExtended { get; }
        
        /// <summary>
        /// Vehicle's BrakedTrailerMaxCombinedGrossWeight
        /// </summary>
        int? BrakedTrailerMaxCombinedGrossWeight { get; }
        /// <summary>
        /// Vehicle's TireFront
        /// </summary>
        string TireFront { get; }

        /// <summary>
        /// Vehicle's TireBack
        /// </summary>
        string TireBack { get; }

        /// <summary>
        /// Vehicle's RimFront
        /// </summary>
        string RimFront { get; }

        /// <summary>
        /// Vehicle's RimBack
        /// </summary>
        string RimBack { get; }

        /// <summary>
        /// Vehicle's AxleWidth1
        /// </summary>
        int? AxleWidth1 { get; }

        /// <summary>
        /// Vehicle's AxleWidth2
        /// </summary>
        int? AxleWidth2 { get; }

        /// <summary>
        /// Vehicle's AxleWidth3
        /// </summary>
        int? AxleWidth3 { get; }

        /// <summary>
        /// Vehicle's AxleWidthMin1
        /// </summary>
        int? AxleWidthMin1 { get; }

        /// <summary>
        /// Vehicle's AxleWidthMin2
        /// </summary>
        int? AxleWidthMin2 { get; }

        /// <summary>
        /// Vehicle's AxleWidthMin3
        /// </summary>
        int? AxleWidthMin3 { get; }

        /// <summary>
        /// Vehicle's Category
        /// </summary>
        string Category { get; }

        /// <summary>
        /// Vehicle's Eeg
        /// </summary>
        string Eeg { get; }

        /// <summary>
        /// Vehicle's Nox1
        /// </summary>
        string Nox1 { get; }

        /// <summary>
        /// Vehicle's Nox2
        /// </summary>
        string Nox2 { get; }

        /// <summary>
        /// Vehicle's Nox3
        /// </summary>
        string Nox3 { get; }

        /// <summary>
        /// Vehicle's ThcNox1
        /// </summary>
        string ThcNox1 { get; }

        /// <summary>
        /// Vehicle's ThcNox2
        /// </summary>
        string ThcNox2 { get; }

        /// <summary>
        /// Vehicle's ThcNox3
        /// </summary>
        string ThcNox3 { get; }

        /// <summary>
        /// Vehicle's EcoClass
        /// </summary>
        string EcoClass { get; }

        /// <summary>
        /// Vehicle's EmissionClass
        /// </summary>
        string EmissionClass { get; }

        /// <summary>
        /// Vehicle's EuroNcap
        /// </summary>
        string EuroNcap { get; }
    }
}
