/*
 * Adapts an owner API response to IVehicleWithOwnerModel, which Run passes to UpdateOwnership;
 * Owner is derived from the owner's type each time it is read.
 */
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

namespace ZalsaLio.ExternalSync.Biluppgifter.Imports;

public class OwnerModel : IVehicleWithOwnerModel
{
    private readonly BiluppgifterApiVehicleOwnerDtoResult _biluppgifterApiVehicle;

    public OwnerModel(BiluppgifterApiVehicleOwnerDtoResult dtoResult)
    {
        _biluppgifterApiVehicle = dtoResult;
    }

    public string LicensePlate => _biluppgifterApiVehicle.Data.Attributes.LicensePlate;
    public string Owner => GetOwner(_biluppgifterApiVehicle);

    private string? GetOwner(BiluppgifterApiVehicleOwnerDtoResult dtoResult)
    {
        if (dtoResult == null)
            return null;

        // A "person" owner yields the personal identity number and a "company" owner the corporate
        // one; any other type, or no owner data, gives null.
        switch (_biluppgifterApiVehicle.Data.Owner.Data?.Type)
        {
            case "person":
                return dtoResult.Data.Owner.Data.Attributes.PersonalIdentityNumber.Value.ToString();
            case "company":
                return dtoResult.Data.Owner.Data.Attributes.CorporateIdentityNumber.Value.ToString();
        }

        return null;    
    }
}
