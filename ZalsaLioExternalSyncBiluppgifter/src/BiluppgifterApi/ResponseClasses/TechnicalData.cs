/*
 * Technical specification of a vehicle: engine power, fuel and emissions, dimensions, weights,
 * tires, rims and axle widths. Many values come in numbered slots, such as power_hp_1 to
 * power_hp_3, fuel, CO2, NOx and sound level, and each slot binds to its own property. Most
 * numbers are nullable, so a missing or null key leaves null. Fuel, chassis, transmission and
 * class fields stay plain integers with no mapping here.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses;

public class TechnicalData
{
    #region Data

    [JsonPropertyName("power_hp_1")]
    public int? PowerHp1 { get; set; }

    [JsonPropertyName("power_hp_2")]
    public int? PowerHp2 { get; set; }

    [JsonPropertyName("power_hp_3")]
    public int? PowerHp3 { get; set; }

    [JsonPropertyName("power_kw_1")]
    public int? PowerKw1 { get; set; }

    [JsonPropertyName("power_kw_2")]
    public int? PowerKw2 { get; set; }

    [JsonPropertyName("power_kw_3")]
    public int? PowerKw3 { get; set; }

    [JsonPropertyName("cylinder_volume")]
    public int? CylinderVolume { get; set; }

    [JsonPropertyName("top_speed")]
    public int? TopSpeed { get; set; }

    [JsonPropertyName("fuel_1")]
    public int? Fuel1 { get; set; }

    [JsonPropertyName("fuel_2")]
    public int? Fuel2 { get; set; }

    [JsonPropertyName("fuel_3")]
    public int? Fuel3 { get; set; }

    [JsonPropertyName("fuel_combination")]
    public int? FuelCombination { get; set; }

    /// <summary>
    /// The consumption, NOx and THC/NOx slots are float so that fractional JSON numbers bind; the
    /// int? fields reject a number with a fractional part.
    /// </summary>
    [JsonPropertyName("consumption_1")]
    public float? Consumption1 { get; set; }

    [JsonPropertyName("consumption_2")]
    public float? Consumption2 { get; set; }

    [JsonPropertyName("consumption_3")]
    public float? Consumption3 { get; set; }

    [JsonPropertyName("co2_1")]
    public int? Co21 { get; set; }

    [JsonPropertyName("Co2_2")]
    public int? Co22 { get; set; }

    [JsonPropertyName("co2_3")]
    public int? Co23 { get; set; }

    /// <summary>
    /// Transmission, Chassi, Color, Length, Width, Height, Category and Eeg have no
    /// JsonPropertyName, so they bind only as far as the serializer options' name matching allows.
    /// </summary>
    public int? Transmission { get; set; }

    /// <summary>
    /// Non-nullable, like the other bools and NumberOfPassengers: a missing key reads as false or
    /// 0, and a JSON null fails the whole deserialization.
    /// </summary>
    [JsonPropertyName("four_wheel_drive")]
    public bool FourWheelDrive { get; set; }

    [JsonPropertyName("sound_level_1")]
    public int? SoundLevel1 { get; set; }

    [JsonPropertyName("sound_level_2")]
    public int? SoundLevel2 { get; set; }

    [JsonPropertyName("sound_level_3")]
    public int? SoundLevel3 { get; set; }

    [JsonPropertyName("number_of_passengers")]
    public int NumberOfPassengers { get; set; }

    [JsonPropertyName("passenger_airbag")]
    public bool PassengerAirbag { get; set; }

    /// <summary>
    /// Property names here and in the weight block differ from the JSON keys; for example, hitch
    /// feeds Pulley1 and total_weight feeds GrossWeight. Properties can be renamed, but the
    /// attribute strings must stay as they are, because they alone bind the keys.
    /// </summary>
    [JsonPropertyName("hitch")]
    public int? Pulley1 { get; set; }

    [JsonPropertyName("hitch_2")]
    public int? Pulley2 { get; set; }

    [JsonPropertyName("chassi_code_1")]
    public int? ChassiCode1 { get; set; }

    [JsonPropertyName("chassi_code_2")]
    public int? ChassiCode2 { get; set; }

    public string? Chassi { get; set; }

    public string? Color { get; set; }

    public int? Length { get; set; }

    public int? Width { get; set; }

    public int? Height { get; set; }

    [JsonPropertyName("kerb_weight")]
    public int? KerbWeight { get; set; }

    [JsonPropertyName("total_weight")]
    public int? GrossWeight { get; set; }

    [JsonPropertyName("load_weight")]
    public int? LadenMass { get; set; }

    [JsonPropertyName("unbraked_trailer_weight")]
    public int? UnbrakedTrailerMaximumAllowedWeight { get; set; }

    /// <summary>
    /// carriage_weight binds to BrakedTrailerGrossWeight, and each trailer limit has its own key,
    /// so the b and be values stay separate.
    /// </summary>
    [JsonPropertyName("carriage_weight")]
    public int? BrakedTrailerGrossWeight { get; set; }

    [JsonPropertyName("trailer_weight_b")]
    public int? BrakedTrailerMaximumAllowedWeightB { get; set; }

    [JsonPropertyName("trailer_weight_be")]
    public int? BrakedTrailerMaximumWeightAllowedBExtended { get; set; }

    [JsonPropertyName("tire_front")]
    public string? TireFront { get; set; }

    [JsonPropertyName("tire_back")]
    public string? TireBack { get; set; }

    [JsonPropertyName("rim_front")]
    public string? RimFront { get; set; }

    [JsonPropertyName("rim_back")]
    public string? RimBack { get; set; }

    /// <summary>
    /// The first axle width reads the key axel_width rather than axle_width_1, while slots 2 and 3
    /// use the axle_width_ prefix.
    /// </summary>
    [JsonPropertyName("axel_width")]
    public int? AxleWidth1 { get; set; }

    [JsonPropertyName("axle_width_2")]
    public int? AxleWidth2 { get; set; }

    [JsonPropertyName("axle_width_3")]
    public int? AxleWidth3 { get; set; }

    [JsonPropertyName("axle_width_min_1")]
    public int? AxleWidthMin1 { get; set; }

    [JsonPropertyName("axle_width_min_2")]
    public int? AxleWidthMin2 { get; set; }

    [JsonPropertyName("axle_width_min_3")]
    public int? AxleWidthMin3 { get; set; }

    public string? Category { get; set; }

    public string? Eeg { get; set; }

    [JsonPropertyName("nox_1")]
    public float? Nox1 { get; set; }

    [JsonPropertyName("nox_2")]
    public float? Nox2 { get; set; }

    [JsonPropertyName("nox_3")]
    public float? Nox3 { get; set; }

    [JsonPropertyName("thc_nox_1")]
    public float? ThcNox1 { get; set; }

    [JsonPropertyName("thc_nox_2")]
    public float? ThcNox2 { get; set; }

    [JsonPropertyName("thc_nox_3")]
    public float? ThcNox3 { get; set; }

    [JsonPropertyName("eco_class")]
    public int? EcoClass { get; set; }

    [JsonPropertyName("emission_class")]
    public int? EmissionClass { get; set; }

    [JsonPropertyName("euro_ncap")]
    public int? EuroNcap { get; set; }

    #endregion
}
