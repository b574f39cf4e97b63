/*
 * Exposes an inspection details model as IInspectionDetailsDto and reads each value from the model
 * at access time.
 */
using ZalsaLio.Core.Infrastructure.ImportedVehicle;
using ZalsaLio.Core.Services.ImportedVehicle;
using System;

namespace ZalsaLio.Services.ImportedVehicle;

public class InspectionDetailsDto : IInspectionDetailsDto
{
    private readonly IInspectionDetailsModel _details;

    public InspectionDetailsDto(IInspectionDetailsModel details)
    {
        _details = details;
    }

    #region Implementation of IInspectionDetailsDto

    /// <summary>
    /// UpdateInspectionDetails writes the status onto the model before this DTO is built, so this
    /// property carries the computed status.
    /// </summary>
    public string InspectionStatus => _details.InspectionStatus;
    public DateTime LastInspectionDate => _details.LastInspectionDate;
    public DateTime InspectionValidUntil => _details.InspectionValidUntil;
    public string Odometer => _details.Odometer;

    #endregion
}
