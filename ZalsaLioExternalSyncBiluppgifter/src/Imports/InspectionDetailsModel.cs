/*
 * Adapts an inspection API response to IInspectionDetailsModel. Both dates go through
 * ApiConverter.StringToDateTime and the meter reading becomes a string, each computed when read.
 */
using System;
using ZalsaLio.Core.Services.ImportedVehicle;
using ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi;

namespace ZalsaLio.ExternalSync.Biluppgifter.Imports;

public class InspectionDetailsModel : IInspectionDetailsModel
{
    private readonly BiluppgifterApiVehicleInspectionDtoResult _inspectionDetails;

    public InspectionDetailsModel(BiluppgifterApiVehicleInspectionDtoResult inspectionDetails)
    {
        _inspectionDetails = inspectionDetails;
    }
    
    /// <summary>
    /// Not filled from the response; it stays null unless a caller sets it.
    /// </summary>
    public string? InspectionStatus { get; set; }

    public DateTime InspectionValidUntil =>
        ApiConverter.StringToDateTime(_inspectionDetails.Data.Inspection.Data.InspectionValidUntil);

    public DateTime LastInspectionDate => 
        ApiConverter.StringToDateTime(_inspectionDetails.Data.Inspection.Data.LastInspectionDate);

    public string Odometer => _inspectionDetails.Data.Inspection.Data.Meter.ToString();
}
