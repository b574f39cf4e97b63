/*
 * Adapts a basic-data API response to IBasicDataModel by reading from Data.Basic.Data each time a
 * property is read. Nothing is copied at construction, so a missing level surfaces only on access.
 */
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

namespace ZalsaLio.ExternalSync.Biluppgifter.Imports;

public class BasicDataModel : IBasicDataModel
{
    private readonly BiluppgifterApiVehicleBasicDtoResult _biluppgifter;

    public BasicDataModel(BiluppgifterApiVehicleBasicDtoResult biluppgifter)
    {
        _biluppgifter = biluppgifter;
    }

    public string Manufacturer => _biluppgifter.Data.Basic.Data.Make;
    public string Model => _biluppgifter.Data.Basic.Data.Model;

    /// <summary>
    /// TechnicalDataModel reuses this value, so a change here also changes its Type.
    /// </summary>
    public string Type => ApiConverter.Type(_biluppgifter.Data.Basic.Data.Type);

    public string TypeClass => _biluppgifter.Data.Basic.Data.TypeClass;

    public int VehicleYear => _biluppgifter.Data.Basic.Data.VehicleYear;

    public int ModelYear => _biluppgifter.Data.Basic.Data.ModelYear;

    public int ReusedLicensePlate => ApiConverter.BoolToInt(_biluppgifter.Data.Basic.Data.ReusedLicensePlate);
}
